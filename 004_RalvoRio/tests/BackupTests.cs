using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Microsoft.Win32;
using Obsaza.Utility;
using Xunit;

namespace RalvoRioTests
{
    /// <summary>
    /// Backup, back up now and lost files, run in this process as Form1 joins them (Load and init,
    /// the sign-in tick, the scan ticks) against the cloud-service stand-in, with the rules and
    /// flags written where the context menu (002) writes them.
    /// </summary>
    [Collection("registry")]
    public class BackupTests
    {
        private readonly CloudService service;

        public BackupTests(CloudService service)
        {
            this.service = service;
        }

        internal static byte[] Bytes(int count)
        {
            return Enumerable.Range(0, count).Select(i => (byte)(i * 13)).ToArray();
        }

        /// <summary>Writes a value under the product's user key (sub "" is the base key).</summary>
        internal static void Set(SignedInProduct product, string sub, string name, string value)
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\" + product.Name + (sub == "" ? "" : @"\" + sub)))
            {
                key.SetValue(name, value);
                key.Flush();   // out at once, as the panel writes
            }
        }

        internal static string Token(CloudService.Client account)
        {
            return (string)Reflect.Get(account, "token");
        }

        /// <summary>A file under the product's folders, written with count bytes.</summary>
        internal static string NewFile(SignedInProduct product, string relative, int count)
        {
            string path = Path.Combine(product.Root, relative);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllBytes(path, Bytes(count));
            return path;
        }

        /// <summary>The computer's backup folder on the service, by the machine name the program gives it.</summary>
        internal static string ComputerFolder(CloudService.Client account)
        {
            return account.Browse("-3")[Environment.MachineName].Key;
        }

        [Fact]
        public void Backup_CreatesTheComputersFolderAndUploadsTheRulesItemsWithTheirChecksums()
        {
            CloudService.Client account = service.Register();
            using (SignedInProduct product = new SignedInProduct())
            {
                string docs = Path.Combine(product.Root, "docs"), one = NewFile(product, "one.txt", 3);
                string big = NewFile(product, @"docs/sub/big.bin", 40000);
                NewFile(product, "docs/a.txt", 5);
                NewFile(product, "docs/skip.tmp", 4);
                NewFile(product, "docs/out/c.txt", 6);
                product.Start(service.Url, account.Id);
                string bs = account.Id + @"\BackupSetting";
                Set(product, bs + @"\BackupRule", docs, "");
                Set(product, bs + @"\BackupRule", one, "");
                Set(product, bs + @"\BackupExcluRule", Path.Combine(docs, "out"), "");
                Set(product, bs, "ExcludeFileType", "tmp|exe");
                product.Tick("tickTimer");

                string computer = ComputerFolder(account);
                Assert.Equal(computer, product.Value(bs, "PCFolderID"));
                Assert.Equal("", product.Value(bs, "PCOverLimit"));
                Assert.Equal("1", product.Value(account.Id + @"\BackupExcluRule", Path.Combine(docs, "out") + "\\"));

                product.Tick("backupScanTimer");

                var top = account.Browse(computer);
                Assert.Equal(new[] { "docs", "one.txt" }, top.Keys.OrderBy(k => k));
                var inDocs = account.Browse(top["docs"].Key);
                Assert.Equal(new[] { "a.txt", "sub" }, inDocs.Keys.OrderBy(k => k));
                string bigId = account.Browse(inDocs["sub"].Key)["big.bin"].Key;
                Assert.Equal(Bytes(40000), File.ReadAllBytes(account.Blob(bigId)));
                // A CRC-32 a 16 KB chunk, numbered from 1, in <file id>.unique under UNIQUE.
                IniFile unique = new IniFile(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), product.Name, "UNIQUE", bigId + ".unique"));
                for (int chunk = 1; chunk <= 3; chunk++)
                    Assert.Equal(CRC32.CalcCRC32Byte(Bytes(40000).Skip((chunk - 1) * 16384).Take(16384).ToArray()).ToString(), unique.IniReadValue("TRUNKVALUE", chunk.ToString()));
                Assert.Equal("", unique.IniReadValue("TRUNKVALUE", "4"));
                Assert.Equal("0", product.Value(account.Id + @"\Stat", "BackupScanStatus"));
            }
        }

        /// <summary>
        /// Items the context menu leaves under BackupNow (flagged by HasBackupNowItem) go up on the
        /// next tick, here while backup runs on a schedule, so nothing else would send them now.
        /// </summary>
        [Fact]
        public void BackUpNow_UploadsTheItemsOnTheNextTickAndClearsThem()
        {
            CloudService.Client account = service.Register();
            using (SignedInProduct product = new SignedInProduct())
            {
                string docs = Path.Combine(product.Root, "docs");
                NewFile(product, "docs/a.txt", 5);
                product.Start(service.Url, account.Id);
                string bs = account.Id + @"\BackupSetting";
                Set(product, bs + @"\BackupRule", docs, "");
                Set(product, bs, "DisableBackupAutomation", "1");
                product.Tick("tickTimer");
                product.Tick("backupScanTimer");
                string docsId = account.Browse(ComputerFolder(account))["docs"].Key;

                string now = NewFile(product, "docs/now.txt", 7);
                Thread.Sleep(1000);
                Assert.False(account.Browse(docsId).ContainsKey("now.txt"));
                Set(product, account.Id + @"\BackupNow", now, "");
                Set(product, bs, "HasBackupNowItem", "1");
                // The backup scan's uploads may still hold the keys the tick reads (Mono ends every handle
                // of a key that one thread closes); the program then takes the items at a later tick.
                for (int tick = 0; tick < 3 && product.Value(bs, "HasBackupNowItem") != "0"; tick++) product.Tick("tickTimer");

                Assert.Equal("0", product.Value(bs, "HasBackupNowItem"));
                Assert.Empty(product.Values(account.Id + @"\BackupNow"));
                for (int i = 0; i < 100 && !account.Browse(docsId).ContainsKey("now.txt"); i++) Thread.Sleep(100);
                Assert.Equal(7, account.Browse(docsId)["now.txt"].Value);
            }
        }

        /// <summary>With the sync from the service left to the user, DBNeedReload asks for one.</summary>
        [Fact]
        public void DBNeedReload_SyncsFromTheServiceWhenAutomationIsOff()
        {
            CloudService.Client account = service.Register();
            using (SignedInProduct product = new SignedInProduct())
            {
                product.Start(service.Url, account.Id);
                string bs = account.Id + @"\BackupSetting";
                Set(product, bs, "DisableSyncAutomation", "1");
                product.Tick("tickTimer");
                account.Put(account.SyncFolder, "r.txt", Bytes(9));
                string r = Path.Combine(product.SyncFolder, "r.txt");

                product.Tick("syncScanTimer");
                Assert.False(File.Exists(r));

                Set(product, bs, "DBNeedReload", "1");
                product.Tick("syncScanTimer");
                Assert.Equal(Bytes(9), File.ReadAllBytes(r));
                Assert.Equal("0", product.Value(bs, "DBNeedReload"));
            }
        }

        /// <summary>
        /// At the next sign-in the service lists the files whose bytes it lost: the one this
        /// computer holds goes up again; the one it doesn't (another computer's backup) is reported
        /// once both first scans are done, and the service drops it.
        /// </summary>
        [Fact]
        public void LostFiles_AreUploadedAgainOrReportedUnrecoverable()
        {
            CloudService.Client account = service.Register();
            string id = account.Put(account.SyncFolder, "a.txt", Bytes(11), 1700000000);
            string other = CloudService.Value(service.Call("/folder/initbackup/", "<create><token>" + Token(account) + "</token><display>"
                + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("other-pc")) + "</display></create>"), "id");
            string gone = account.Put(other, "gone.txt", Bytes(4));
            using (SignedInProduct product = new SignedInProduct())
            {
                product.Start(service.Url, account.Id);
                product.Tick("tickTimer");
                product.Tick("syncScanTimer");
                Assert.True(File.Exists(Path.Combine(product.SyncFolder, "a.txt")));
                File.Delete(account.Blob(id));
                File.Delete(account.Blob(gone));

                // The program starts again and signs in.
                product.Form.Dispose();
                product.Start(service.Url, account.Id);
                int reported = service.Count("/file/setclientunrecoverablefiles/");
                product.Tick("tickTimer");
                Assert.Equal(new[] { id, gone }.OrderBy(x => x), ((List<string>)Reflect.Get(product.Form, "lostFileList")).OrderBy(x => x));
                product.Tick("syncScanTimer");
                product.Tick("backupScanTimer");
                product.Tick("tickTimer");

                Assert.Equal(Bytes(11), File.ReadAllBytes(account.Blob(id)));
                Assert.Equal(reported + 1, service.Count("/file/setclientunrecoverablefiles/"));
                Assert.Empty(account.Browse(other));
                Assert.Empty((List<string>)Reflect.Get(product.Form, "lostFileList"));
            }
        }
    }
}
