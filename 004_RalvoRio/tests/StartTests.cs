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
            if (Directory.Exists(appData))
                foreach (string log in Directory.GetFiles(appData, "AwsService.log", SearchOption.AllDirectories))
                    using (StreamReader r = new StreamReader(new FileStream(log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete)))
                        all.Append(r.ReadToEnd());
            return all.ToString();
        }

        private string WaitForLog(string text, int seconds)
        {
            for (int i = 0; i < seconds * 2 && !Logs().Contains(text) && !program.HasExited; i++) Thread.Sleep(500);
            return Logs();
        }

        [Fact]
        public void SignedIn_GetsTheGatewayFromThePortalAndKeepsTheToken()
        {
            CloudService.Client account = service.Register();
            Directory.CreateDirectory(product.Home);
            service.Trust(product.Home);
            using (Process panel = product.Mono(Path.Combine(ProgramFolder, "Panel.exe"), string.Join(" ", new[] {
                "--product", product.Name, "--program-folder", "\"" + ProgramFolder + "\"", "--account", account.Id,
                "--password", SignedInProduct.Password, "--sync-folder", "\"" + product.SyncFolder + "\"", "--service", service.Url })))
            {
                Assert.True(panel.WaitForExit(60000));
                Assert.Equal(0, panel.ExitCode);
            }

            program = product.Mono(Path.Combine(ProgramFolder, "RalvoRio.exe"), "");
            string log = WaitForLog("tickTimer_Tick end", 60);
            // Mono writes a key's values out a few seconds after they change.
            for (int i = 0; i < 40 && (product.Stored(account.Id.ToLowerInvariant() + "/backupsetting", "Token") == null || product.Stored("", "serviceGatewayURL") == null); i++) Thread.Sleep(250);

            Assert.Contains("current userid =" + account.Id, log);
            Assert.Contains(@"mirrorFolderPath Path: /:\aws\" + product.Name, log);
            Assert.Contains("init ok!", log);
            Assert.Contains("id/pwd ok, state change to VALID_TOKEN", log);
            Assert.Contains("POST /member/requestservicegateway/ 0", service.Requests);
            Assert.Contains("POST /member/requesttoken/ 0", service.Requests);
            Assert.Equal(service.Url, product.Stored("", "serviceGatewayURL"));
            Assert.Matches("^[0-9a-f]{32}$", new Obsaza.Utility.SimpleEncrypt().StringDecrypt(product.Stored(account.Id.ToLowerInvariant() + "/backupsetting", "Token")));
            Assert.False(program.HasExited);
        }

        [Fact]
        public void WithoutAccount_Exits()
        {
            Directory.CreateDirectory(product.Home);
            program = product.Mono(Path.Combine(ProgramFolder, "RalvoRio.exe"), "");

            Assert.True(program.WaitForExit(60000));
            Assert.Contains("userid error:", Logs());
            Assert.Contains("F1 load End App", Logs());
            Assert.DoesNotContain("tickTimer_Tick", Logs());
        }

        public void Dispose()
        {
            if (program != null)
            {
                if (!program.HasExited) program.Kill();
                program.WaitForExit(10000);
                program.Dispose();
            }
            product.Dispose();
        }
    }
}
