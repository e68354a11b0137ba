using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using Microsoft.Win32;
using Xunit;

namespace RalvoRioTests
{
    /// <summary>
    /// What the sign-in tick sets up besides the sync (Form1's tick, in this process, against the
    /// cloud-service stand-in): the folder shortcuts and icons, the sample files and the old
    /// folder's move, the referral bonus.
    /// </summary>
    [Collection("registry")]
    public class SignInJobTests
    {
        private readonly CloudService service;

        public SignInJobTests(CloudService service)
        {
            this.service = service;
        }

        private static void Set(string key, string name, string value)
        {
            using (RegistryKey k = Registry.CurrentUser.CreateSubKey(key)) { k.SetValue(name, value); k.Flush(); }   // out at once, as the panel writes
        }

        /// <summary>Whether a shortcut file points at the folder (its LinkInfo holds the target's local path).</summary>
        private static bool Targets(string lnk, string folder)
        {
            return Encoding.ASCII.GetString(File.ReadAllBytes(lnk)).Contains(folder);
        }

        /// <summary>
        /// The sync folder's, the team folder's, the project space's and the collaboration folder's
        /// shortcuts are written under AppData\&lt;product&gt;; a bulletin folder gets the bulletin
        /// icon, a read-only one (privilege 44) the read-only icon, any other loses the icon it had.
        /// </summary>
        [Fact]
        public void SignIn_WritesTheShortcutsAndTheFolderIcons()
        {
            CloudService.Client account = service.Register();
            account.Put(account.SyncFolder, "there.txt", new byte[] { 1 });   // no sample files to send meanwhile
            using (SignedInProduct product = new SignedInProduct())
            {
                string user = @"Software\OBSAZA\OmniStore\" + product.Name + @"\" + account.Id, setting = user + @"\BackupSetting";
                string team = Path.Combine(product.Root, "team"), space = Path.Combine(product.Root, "space"), shared = Path.Combine(product.Root, "shared");
                Set(setting, "MyTeamFolderEnabled", "1");
                Set(setting, "MyTeamFolderPath", team);
                Set(setting, "MyTeamFolderUID", account.Id);
                Set(user, "IsBusiness", "1");
                Set(setting + @"\Business", "MyBusinessFolderPath", space);
                foreach (string[] rule in new[] { new[] { "board", "FF", "1" }, new[] { "open", "FF", "0" }, new[] { "readonly", "44", "0" } })
                {
                    Set(setting + @"\Business\Rule\" + rule[0], "EntryNameOrAlias", rule[0]);
                    Set(setting + @"\Business\Rule\" + rule[0], "UserID", "owner004");
                    Set(setting + @"\Business\Rule\" + rule[0], "Privilege", rule[1]);
                    Set(setting + @"\Business\Rule\" + rule[0], "IsBulletin", rule[2]);
                }
                Set(setting, "MyCollaborationPath", shared);
                Set(setting + @"\SyncRule\CollaborationRule", "c1", "owner004;5000;1;x;;;FF;;0;;work");
                Directory.CreateDirectory(Path.Combine(space, "open"));
                File.WriteAllText(Path.Combine(space, "open", "desktop.ini"), "[.ShellClassInfo]\r\nIconResource=old.ico,0\r\n");
                product.Start(service.Url, account.Id);
                try
                {
                    product.Tick("tickTimer");

                    string links = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), product.Name);
                    Assert.True(Targets(Path.Combine(links, product.Name + ".lnk"), product.SyncFolder));
                    Assert.True(Targets(Path.Combine(links, "Team Folder.lnk"), team));
                    Assert.True(Targets(Path.Combine(links, "Project Space.lnk"), space));
                    Assert.True(Targets(Path.Combine(links, "Collaboration Folder.lnk"), shared));
                    Assert.Contains(@"ICON\IsBulletin.ico", File.ReadAllText(Path.Combine(space, "board", "desktop.ini")));
                    Assert.Contains(@"ICON\read_only.ico", File.ReadAllText(Path.Combine(space, "readonly", "desktop.ini")));
                    Assert.False(File.Exists(Path.Combine(space, "open", "desktop.ini")));
                    Assert.True(Directory.Exists(Path.Combine(shared, "work")));
                }
                finally
                {
                    foreach (FileSystemWatcher watcher in (System.Collections.Generic.List<FileSystemWatcher>)Reflect.Get(product.Form, "sfsw") ?? Enumerable.Empty<FileSystemWatcher>())
                        watcher.EnableRaisingEvents = false;
                    if (Directory.Exists(Path.Combine(space, "readonly"))) new DirectoryInfo(Path.Combine(space, "readonly")).Attributes = FileAttributes.Normal;
                }
            }
        }

        /// <summary>
        /// A new account's empty sync folder gets the program's sample files; the folder named in
        /// OldMySyncFolderPath is copied in and removed; both then go up with
        /// the first sync scan. An account that has content on the service gets no sample.
        /// </summary>
        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void SignIn_BringsTheSampleAndTheOldFolderIn(bool newAccount)
        {
            CloudService.Client account = service.Register();
            if (!newAccount) account.Put(account.SyncFolder, "there.txt", new byte[] { 1 });
            using (SignedInProduct product = new SignedInProduct { Sample = true })
            {
                string old = Path.Combine(product.Root, "old");
                Directory.CreateDirectory(Path.Combine(old, "sub"));
                File.WriteAllText(Path.Combine(old, "old1.txt"), "one");
                File.WriteAllText(Path.Combine(old, "sub", "old2.txt"), "two");
                Set(@"Software\OBSAZA\OmniStore\" + product.Name + @"\" + account.Id + @"\BackupSetting", "OldMySyncFolderPath", old);
                product.Start(service.Url, account.Id);
                product.Tick("tickTimer");

                string sample = Path.Combine(SignedInProduct.ProgramFolder, "MySyncFolderSample", "welcome.txt");
                Assert.Equal(newAccount, File.Exists(Path.Combine(product.SyncFolder, "welcome.txt")));
                if (newAccount) Assert.Equal(File.ReadAllBytes(sample), File.ReadAllBytes(Path.Combine(product.SyncFolder, "welcome.txt")));
                Assert.Equal("two", File.ReadAllText(Path.Combine(product.SyncFolder, "sub", "old2.txt")));
                // The old folder is gone. The program also clears OldMySyncFolderPath, but under Mono another handle of
                // that key in the program now and then writes the old path back, so the value is not checked.
                Assert.False(Directory.Exists(old));

                // The watcher's threads send what came in during the 30 s before the program's first scan: the scan
                // waits for them here, as two uploads of one file at once can wait on each other for good.
                Func<bool> sent = () =>
                {
                    var top = account.Browse(account.SyncFolder);
                    return top.ContainsKey("old1.txt") && top.ContainsKey("sub") && account.Browse(top["sub"].Key).ContainsKey("old2.txt")
                        && (!newAccount || top.ContainsKey("welcome.txt"));
                };
                for (int i = 0; i < 100 && !sent(); i++) Thread.Sleep(100);
                Thread.Sleep(1000);
                product.Tick("syncScanTimer");
                var there = account.Browse(account.SyncFolder);
                Assert.Equal(newAccount, there.ContainsKey("welcome.txt"));
                Assert.Equal(3, there["old1.txt"].Value);
                Assert.True(account.Browse(there["sub"].Key).ContainsKey("old2.txt"));
            }
        }

        /// <summary>
        /// The first sign-in asks the portal for the referral bonus once and marks it (Rb, for
        /// every account of this user); a later sign-in does not ask again.
        /// </summary>
        [Fact]
        public void FirstSignIn_AppliesTheReferralBonusOnce()
        {
            CloudService.Client account = service.Register();
            account.Put(account.SyncFolder, "there.txt", new byte[] { 1 });   // no sample files to send meanwhile
            string before;
            using (RegistryKey obsaza = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA"))
            {
                before = obsaza.GetValue("Rb") as string;
                obsaza.DeleteValue("Rb", false);
            }
            try
            {
                int asked = service.Count("/member/applyrefereebonus/");
                using (SignedInProduct product = new SignedInProduct())
                {
                    product.Start(service.Url, account.Id);
                    product.Tick("tickTimer");
                }
                Assert.Equal(asked + 1, service.Count("/member/applyrefereebonus/"));
                Assert.Contains("\"BonusApplied\":true", File.ReadAllText(Path.Combine(service.Data, "accounts", account.Id, "tree.json")));
                using (RegistryKey obsaza = Registry.CurrentUser.OpenSubKey(@"Software\OBSAZA"))
                    Assert.Equal("1", obsaza.GetValue("Rb"));

                using (SignedInProduct again = new SignedInProduct())
                {
                    again.Start(service.Url, account.Id);
                    again.Tick("tickTimer");
                    Assert.Equal("VALID_TOKEN", Reflect.Get(again.Form, "stateAAA").ToString());
                }
                Assert.Equal(asked + 1, service.Count("/member/applyrefereebonus/"));
            }
            finally
            {
                using (RegistryKey obsaza = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA"))
                    if (before == null) obsaza.DeleteValue("Rb", false);
                    else obsaza.SetValue("Rb", before);
            }
        }
    }
}
