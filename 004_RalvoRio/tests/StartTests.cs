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

        private string Home { get { return Path.Combine(product.Root, "home"); } }
        private static string ProgramFolder { get { return SignedInProduct.ProgramFolder; } }

        private Process Mono(string exe, string arguments)
        {
            Assert.False(string.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")), "run the tests under xvfb-run -a");
            ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + exe + "\" " + arguments);
            start.UseShellExecute = false;
            start.WorkingDirectory = Path.GetDirectoryName(exe);
            start.EnvironmentVariables["HOME"] = Home;
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            return Process.Start(start);
        }

        private string Logs()
        {
            StringBuilder all = new StringBuilder();
            string appData = Path.Combine(Home, ".config");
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

        /// <summary>A value of the program's registry as Mono keeps it in the HOME's files; null while it is not written out.</summary>
        private string Stored(string key, string name)
        {
            string file = Path.Combine(Home, ".mono", "registry", "CurrentUser", "software", "obsaza", "omnistore", product.Name.ToLowerInvariant(), key, "values.xml");
            if (!File.Exists(file)) return null;
            XmlDocument doc = new XmlDocument { XmlResolver = null };
            // The program rewrites the file as its values change: a read meanwhile is tried again.
            for (int attempt = 0; ; attempt++)
                try { doc.Load(file); break; }
                catch (XmlException) { if (attempt == 20) return null; Thread.Sleep(50); }
            XmlNode value = doc.SelectSingleNode("values/value[@name='" + name + "']");
            return value == null ? null : value.InnerText;
        }

        [Fact]
        public void SignedIn_GetsTheGatewayFromThePortalAndKeepsTheToken()
        {
            CloudService.Client account = service.Register();
            Directory.CreateDirectory(Home);
            service.Trust(Home);
            using (Process panel = Mono(Path.Combine(ProgramFolder, "Panel.exe"), string.Join(" ", new[] {
                "--product", product.Name, "--program-folder", "\"" + ProgramFolder + "\"", "--account", account.Id,
                "--password", SignedInProduct.Password, "--sync-folder", "\"" + product.SyncFolder + "\"", "--service", service.Url })))
            {
                Assert.True(panel.WaitForExit(60000));
                Assert.Equal(0, panel.ExitCode);
            }

            program = Mono(Path.Combine(ProgramFolder, "RalvoRio.exe"), "");
            string log = WaitForLog("tickTimer_Tick end", 60);
            // Mono writes a key's values out a few seconds after they change.
            for (int i = 0; i < 40 && (Stored(account.Id.ToLowerInvariant() + "/backupsetting", "Token") == null || Stored("", "serviceGatewayURL") == null); i++) Thread.Sleep(250);

            Assert.Contains("current userid =" + account.Id, log);
            Assert.Contains(@"mirrorFolderPath Path: /:\aws\" + product.Name, log);
            Assert.Contains("init ok!", log);
            Assert.Contains("id/pwd ok, state change to VALID_TOKEN", log);
            Assert.Contains("POST /member/requestservicegateway/ 0", service.Requests);
            Assert.Contains("POST /member/requesttoken/ 0", service.Requests);
            Assert.Equal(service.Url, Stored("", "serviceGatewayURL"));
            Assert.Matches("^[0-9a-f]{32}$", new Obsaza.Utility.SimpleEncrypt().StringDecrypt(Stored(account.Id.ToLowerInvariant() + "/backupsetting", "Token")));
            Assert.False(program.HasExited);
        }

        [Fact]
        public void WithoutAccount_Exits()
        {
            Directory.CreateDirectory(Home);
            program = Mono(Path.Combine(ProgramFolder, "RalvoRio.exe"), "");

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
