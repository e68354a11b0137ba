using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using Xunit;

namespace RalvoRioTests
{
    /// <summary>RalvoRio.exe started as the README starts it, each run with a HOME (registry, AppData) of its own.</summary>
    [Collection("registry")]
    public class StartTests : IDisposable
    {
        private readonly SignedInProduct product = new SignedInProduct();
        private Process program;

        private string Home { get { return Path.Combine(product.Root, "home"); } }
        // The test run's own output folder (the runner may load the assemblies from shadow copies).
        private static string ProgramFolder { get { return Path.GetDirectoryName(new Uri(typeof(RalvoRio.Form1).Assembly.CodeBase).LocalPath); } }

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

        [Fact]
        public void SignedIn_RunsLoadAndInitAndKeepsTicking()
        {
            Directory.CreateDirectory(Home);
            using (Process panel = Mono(Path.Combine(ProgramFolder, "Panel.exe"), string.Join(" ", new[] {
                "--product", product.Name, "--program-folder", "\"" + ProgramFolder + "\"", "--account", SignedInProduct.Account,
                "--password", SignedInProduct.Password, "--sync-folder", "\"" + product.SyncFolder + "\"", "--service", "https://127.0.0.1:9" })))
            {
                Assert.True(panel.WaitForExit(60000));
                Assert.Equal(0, panel.ExitCode);
            }

            program = Mono(Path.Combine(ProgramFolder, "RalvoRio.exe"), "");
            string log = WaitForLog("tickTimer_Tick end", 60);

            Assert.Contains("current userid =" + SignedInProduct.Account, log);
            Assert.Contains(@"mirrorFolderPath Path: /:\aws\" + product.Name, log);
            Assert.Contains("init ok!", log);
            Assert.Contains("check id/pwd:" + SignedInProduct.Account, log);
            Assert.Contains("tickTimer_Tick end", log);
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
