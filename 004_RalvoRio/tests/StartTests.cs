using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Xml;
using Xunit;

namespace RalvoRioTests
{
    /// <summary>
    /// RalvoRio.exe started as the README starts it, each run with a HOME (registry, AppData, trust
    /// store) of its own.
    /// </summary>
    [Collection("registry")]
    public class StartTests : IDisposable
    {
        private readonly CloudService service;
        /// <summary>
        /// A new product, with its own name and Root, for each test, since xUnit makes a new
        /// instance of the class for every test it runs.
        /// </summary>
        private readonly SignedInProduct product = new SignedInProduct();
        private Process program;

        public StartTests(CloudService service)
        {
            this.service = service;
        }

        private static string ProgramFolder { get { return SignedInProduct.ProgramFolder; } }

        private string Logs()
        {
            StringBuilder all = new StringBuilder();
            string appData = Path.Combine(product.Home, ".config");
            // The log files are opened with ReadWrite and Delete sharing so that they can be read
            // while the running program still holds them open; every AwsService.log under .config
            // is joined into one string.
            if (Directory.Exists(appData))
                foreach (string log in Directory.GetFiles(appData, "AwsService.log", SearchOption.AllDirectories))
                    using (StreamReader r = new StreamReader(new FileStream(log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete)))
                        all.Append(r.ReadToEnd());
            return all.ToString();
        }

        private string WaitForLog(string text, int seconds)
        {
            // Polls every 0.5 s, so 60 seconds means up to 120 reads; it stops early once the text
            // is there or the program has ended, and returns the whole log either way so that a
            // failed Contains shows all of it.
            for (int i = 0; i < seconds * 2 && !Logs().Contains(text) && !program.HasExited; i++) Thread.Sleep(500);
            return Logs();
        }

        /// <summary>Signs the account in with the panel stand-in and starts the program.</summary>
        private void Start(CloudService.Client account)
        {
            Directory.CreateDirectory(product.Home);
            service.Trust(product.Home);
            // Paths are put in quotes so that a folder name with spaces stays one argument.
            using (Process panel = product.Mono(Path.Combine(ProgramFolder, "Panel.exe"), string.Join(" ", new[] {
                "--product", product.Name, "--program-folder", "\"" + ProgramFolder + "\"", "--account", account.Id,
                "--password", SignedInProduct.Password, "--sync-folder", "\"" + product.SyncFolder + "\"", "--service", service.Url })))
            {
                // The panel must end within 60 s with exit code 0, or the program started next
                // would have no signed-in account (see WithoutAccount_Exits).
                Assert.True(panel.WaitForExit(60000));
                Assert.Equal(0, panel.ExitCode);
            }

            program = product.Mono(Path.Combine(ProgramFolder, "RalvoRio.exe"), "");
        }

        [Fact]
        public void SignedIn_GetsTheGatewayFromThePortalAndKeepsTheToken()
        {
            CloudService.Client account = service.Register();
            Start(account);
            // Waits up to 60 s for the end of the first tickTimer tick.
            string log = WaitForLog("tickTimer_Tick end", 60);
            // Mono writes a key's values out a few seconds after they change.
            for (int i = 0; i < 40 && (product.Stored(account.Id.ToLowerInvariant() + "/backupsetting", "Token") == null || product.Stored("", "serviceGatewayURL") == null); i++) Thread.Sleep(250);

            // The account's key is read with its id in lower case, as Stored does for the product
            // name, because Mono's registry folders under HOME are lower case.
            Assert.Contains("current userid =" + account.Id, log);
            // Under Mono the drive part of the mirror path comes out as "/:", and its last part is
            // the product's name.
            Assert.Contains(@"mirrorFolderPath Path: /:\aws\" + product.Name, log);
            Assert.Contains("init ok!", log);
            Assert.Contains("id/pwd ok, state change to VALID_TOKEN", log);
            Assert.Contains("POST /member/requestservicegateway/ 0", service.Requests);
            Assert.Contains("POST /member/requesttoken/ 0", service.Requests);
            Assert.Equal(service.Url, product.Stored("", "serviceGatewayURL"));
            // The token is stored encrypted; decrypted with SimpleEncrypt it must be 32 lower-case
            // hex characters.
            Assert.Matches("^[0-9a-f]{32}$", new Obsaza.Utility.SimpleEncrypt().StringDecrypt(product.Stored(account.Id.ToLowerInvariant() + "/backupsetting", "Token")));
            Assert.False(program.HasExited);
        }

        /// <summary>
        /// A new machine's first sign-in: the service's tree comes down into the empty sync folder while
        /// the user looks at it (each listing raises the sync folder watcher's events under Mono).
        /// </summary>
        [Fact]
        public void SignedIn_BringsTheServicesTreeIntoAnEmptyFolder()
        {
            CloudService.Client account = service.Register();
            account.Put(account.SyncFolder, "top.txt", new byte[] { 1, 2, 3 });
            string docs = account.CreateFolder(account.SyncFolder, "docs");
            account.Put(docs, "report.txt", new byte[700]);
            account.Put(docs, "notes.md", new byte[] { 4 });
            account.Put(account.CreateFolder(docs, "inner"), "deep.bin", new byte[100000]);
            Start(account);

            string[] tree = { "docs/inner/deep.bin", "docs/notes.md", "docs/report.txt", "top.txt" };
            // The panel stand-in made the folder.
            Func<string[]> local = () => Directory.GetFiles(product.SyncFolder, "*", SearchOption.AllDirectories)
                .Select(f => f.Substring(product.SyncFolder.Length + 1)).OrderBy(f => f).ToArray();
            // Polls for up to 240 × 0.5 s = 120 s, ending early if the program exits.
            for (int i = 0; i < 240 && !local().SequenceEqual(tree) && !program.HasExited; i++) Thread.Sleep(500);
            Assert.Equal(tree, local());
            // Only the size of the largest file is compared, not its bytes.
            Assert.Equal(100000, new FileInfo(Path.Combine(product.SyncFolder, "docs", "inner", "deep.bin")).Length);
        }

        [Fact]
        public void WithoutAccount_Exits()
        {
            // HOME exists, but no panel sign-in ran, so the program finds no account.
            Directory.CreateDirectory(product.Home);
            program = product.Mono(Path.Combine(ProgramFolder, "RalvoRio.exe"), "");

            // The program has to end by itself within 60 s, with code 0, before any timer tick.
            Assert.True(program.WaitForExit(60000));
            Assert.Equal(0, program.ExitCode);
            Assert.Contains("userid error:", Logs());
            Assert.Contains("F1 load End App", Logs());
            Assert.DoesNotContain("tickTimer_Tick", Logs());
        }

        public void Dispose()
        {
            if (program != null)
            {
                // Waits up to 10 s for a killed program to end before product.Dispose deletes
                // Root, which holds Home.
                if (!program.HasExited) program.Kill();
                program.WaitForExit(10000);
                program.Dispose();
            }
            product.Dispose();
        }
    }
}
