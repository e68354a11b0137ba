using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Resources;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Xml;
using Xunit;

namespace RalvoRioTests
{
    /// <summary>
    /// RalvoRio.exe started as the README starts it, from a program folder that holds
    /// LANGUAGE/HomeCloud.resx, with a HOME of its own whose trust store lacks the stand-in's
    /// certificate: the program lets that certificate pass for the home server the user typed.
    /// </summary>
    [Collection("registry")]
    public class HomeCloudTests : IDisposable
    {
        private readonly CloudService service;
        private readonly SignedInProduct product = new SignedInProduct();
        private Process program;

        public HomeCloudTests(CloudService service)
        {
            this.service = service;
        }

        /// <summary>The access code of a home-cloud area the account registers for a home server.</summary>
        private string AccessCode(CloudService.Client account)
        {
            string hash = CloudService.Hex(MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(SignedInProduct.Password)));
            string portal = "<userid>" + account.Id + "</userid><hashpwd>" + hash + "</hashpwd>";
            Assert.Equal("0", CloudService.Value(service.Call("/member/initattachablearea/", "<initattachablearea>" + portal
                + "<areaguid>" + Guid.NewGuid().ToString("N") + "</areaguid><attachableareaname>home</attachableareaname></initattachablearea>"), "status"));
            return CloudService.Value(service.Call("/member/listattachablearea/", "<listattachablearea>" + portal + "</listattachablearea>"), "accesscode");
        }

        [Fact]
        public void HomeCloud_GetsTheTokenWithTheAccessCodeAndPassesTheHomeServersCertificate()
        {
            CloudService.Client account = service.Register();
            string code = AccessCode(account);
            // The program with its files, in a folder of its own with the home-cloud keys.
            string app = Path.Combine(product.Root, "app");
            Directory.CreateDirectory(Path.Combine(app, "LANGUAGE"));
            string[] files = typeof(RalvoRio.Form1).Assembly.GetReferencedAssemblies().Select(a => a.Name + ".dll")
                .Concat(new[] { "RalvoRio.exe", "RalvoRio.exe.config", "awsservice.config", Path.Combine("LANGUAGE", "en-us.resx") }).ToArray();
            foreach (string file in files.Where(f => File.Exists(Path.Combine(SignedInProduct.ProgramFolder, f))))
                File.Copy(Path.Combine(SignedInProduct.ProgramFolder, file), Path.Combine(app, file));
            using (ResXResourceWriter keys = new ResXResourceWriter(Path.Combine(app, "LANGUAGE", "HomeCloud.resx")))
                keys.AddResource("ShortCutName", "Home Cloud");
            Directory.CreateDirectory(product.Home);
            using (Process panel = product.Mono(Path.Combine(SignedInProduct.ProgramFolder, "Panel.exe"), string.Join(" ", new[] {
                "--product", product.Name, "--program-folder", "\"" + app + "\"", "--account", account.Id, "--password", SignedInProduct.Password,
                "--sync-folder", "\"" + product.SyncFolder + "\"", "--service", service.Url, "--access-code", code })))
                Assert.True(panel.WaitForExit(60000) && panel.ExitCode == 0);
            int obtained = service.Count("/member/obtaintoken/"), requested = service.Count("/member/requesttoken/"), lost = service.Count("/file/getlostfiles/");

            program = product.Mono(Path.Combine(app, "RalvoRio.exe"), "");
            for (int i = 0; i < 120 && (product.Stored(account.Id.ToLowerInvariant() + "/backupsetting", "Token") == null || product.Stored("", "SDFullName") == null) && !program.HasExited; i++) Thread.Sleep(250);

            Assert.Equal(obtained + 1, service.Count("/member/obtaintoken/"));
            Assert.Equal(requested, service.Count("/member/requesttoken/"));
            // The info relay the token names, at the home server's SSL port, took the token.
            Assert.Equal(lost + 1, service.Count("/file/getlostfiles/"));
            Assert.Matches("^[0-9a-f]{32}$", new Obsaza.Utility.SimpleEncrypt().StringDecrypt(product.Stored(account.Id.ToLowerInvariant() + "/backupsetting", "Token")));
            // HomeCloud.resx's ShortCutName names the shortcut, with the home server's name (SDName, none here).
            Assert.Equal("Home Cloud()", product.Stored("", "SDFullName"));
            Assert.False(program.HasExited);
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
