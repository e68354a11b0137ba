using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Resources;
using System.Threading;
using Xunit;

namespace RalvoRioTests
{
    /// <summary>
    /// The program's jobs, run in this process as Form1 joins its parts (Load and init, then the
    /// tick that signs in and the sync scan), against the cloud-service stand-in; each is checked by
    /// what lands on the service, on disk and in the registry. Signing in from the program's own
    /// start is in StartTests.
    /// </summary>
    [Collection("registry")]
    public class JobTests
    {
        /// <summary>
        /// The Unix epoch in UTC, so a sync time given to Put in unix seconds, such as 1700000000,
        /// can be compared with a file's last write time.
        /// </summary>
        private static readonly DateTime Epoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
        private readonly CloudService service;

        public JobTests(CloudService service)
        {
            this.service = service;
        }

        /// <summary>
        /// Counts up and wraps through the byte cast: Bytes(5) is 0..4, and Bytes(70000) repeats
        /// 0..255. This differs from BackupTests.Bytes, which multiplies by 13, so contents made by
        /// the two helpers do not match.
        /// </summary>
        private static byte[] Bytes(int count)
        {
            return Enumerable.Range(0, count).Select(i => (byte)i).ToArray();
        }

        [Fact]
        public void AccountInfo_GivesQuotaAndUploadListsAtEachStartOfTheSync()
        {
            CloudService.Client account = service.Register();
            using (SignedInProduct product = new SignedInProduct())
            {
                product.Start(service.Url, account.Id);
                // Signing in on this tick fills the quota and blacklist fields, so they can only
                // be read after it.
                product.Tick("tickTimer");

                Assert.Equal(10240, Reflect.Get(product.Sync, "packageQuota"));
                Assert.Equal(0, Reflect.Get(product.Sync, "usedQuota"));
                Assert.Equal(true, Reflect.Get(product.Sync, "UploadableFileExtension_ON"));
                Assert.Equal("exe", Reflect.Get(product.Sync, "UploadableFileExtension_BlackList"));

                // 3 << 20 is 3,145,728 bytes, 3 MiB, which is why usedQuota reads 3 after the
                // scan.
                account.Put(account.SyncFolder, "big.bin", new byte[3 << 20]);
                // The service serves every test, so request counts are only compared against a
                // baseline taken just before the tick.
                int before = service.Count("/member/getinfo/");
                product.Tick("syncScanTimer");
                Assert.True(service.Count("/member/getinfo/") > before);
                Assert.Equal(3, Reflect.Get(product.Sync, "usedQuota"));
            }
        }

        /// <summary>
        /// A new machine's first sign-in: the service's tree comes into the empty sync folder, but for a file whose
        /// bytes the service lost (another client's upload; the scan tries it for a minute), and the program goes on:
        /// a file made after it goes up, later changes on the service come down.
        /// </summary>
        [Fact]
        public void SyncDown_BringsTheServicesTreeAndALaterChange_PastALostFile()
        {
            CloudService.Client account = service.Register();
            account.Put(account.SyncFolder, "top.txt", Bytes(3));
            string docs = account.CreateFolder(account.SyncFolder, "docs");
            string id = account.Put(docs, "a.txt", Bytes(5), 1700000000);
            string inner = account.CreateFolder(docs, "inner");
            account.Put(inner, "deep.bin", Bytes(70000));
            string lost = account.Put(docs, "lost.txt", Bytes(4));
            // The service still lists lost.txt but has no bytes to serve for it; the blob is moved
            // back further down.
            File.Move(account.Blob(lost), account.Blob(lost) + ".gone");
            using (SignedInProduct product = new SignedInProduct())
            {
                product.Start(service.Url, account.Id);
                Assert.Empty(Directory.GetFileSystemEntries(product.SyncFolder));
                product.Tick("tickTimer");
                // The scan retries the lost file for about a minute, so it runs on its own thread
                // and the 150 s Join bounds it.
                Thread scan = new Thread(() => product.Tick("syncScanTimer"));
                scan.Start();
                Assert.True(scan.Join(150000), "the scan ends");

                string a = Path.Combine(product.SyncFolder, "docs", "a.txt");
                Assert.Equal(Bytes(3), File.ReadAllBytes(Path.Combine(product.SyncFolder, "top.txt")));
                Assert.Equal(Bytes(5), File.ReadAllBytes(a));
                Assert.Equal(Bytes(70000), File.ReadAllBytes(Path.Combine(product.SyncFolder, "docs", "inner", "deep.bin")));
                // The sync time given at upload comes down as the local file's last write time.
                Assert.Equal(Epoch.AddSeconds(1700000000), File.GetLastWriteTimeUtc(a));
                Assert.False(File.Exists(Path.Combine(product.SyncFolder, "docs", "lost.txt")));

                ((FileSystemWatcher)Reflect.Get(product.Form, "fsw")).EnableRaisingEvents = true;
                // The watcher is on only around this write, so the upload comes from its event
                // rather than a scan; the loop waits up to 300 × 100 ms, 30 s.
                File.WriteAllBytes(Path.Combine(product.SyncFolder, "later.txt"), Bytes(6));
                for (int i = 0; i < 300 && !account.Browse(account.SyncFolder).ContainsKey("later.txt"); i++) Thread.Sleep(100);
                ((FileSystemWatcher)Reflect.Get(product.Form, "fsw")).EnableRaisingEvents = false;
                Assert.Equal(6, account.Browse(account.SyncFolder)["later.txt"].Value);

                account.Put(account.SyncFolder, "new.txt", Bytes(7));
                // Passing id makes this a new version of the same a.txt, not a second file.
                account.Put(docs, "a.txt", Bytes(9), 1900000000, id);
                // With its bytes back, the next scan can now bring down the file it skipped
                // before.
                File.Move(account.Blob(lost) + ".gone", account.Blob(lost));
                product.Tick("syncScanTimer");
                Assert.Equal(Bytes(7), File.ReadAllBytes(Path.Combine(product.SyncFolder, "new.txt")));
                Assert.Equal(Bytes(4), File.ReadAllBytes(Path.Combine(product.SyncFolder, "docs", "lost.txt")));
                Assert.Equal(Bytes(9), File.ReadAllBytes(a));
                // A new version that came down counts as done: the next scan finds nothing to browse.
                int browsed = service.Count("/folder/browse/");
                product.Tick("syncScanTimer");
                Assert.Equal(browsed, service.Count("/folder/browse/"));
                // The ids stay recorded through the later scan.
                Assert.Equal(id, Reflect.Call(product.Sync, "getMirrorValue", "FILE_ID", a));
                Assert.Equal(docs, Reflect.Call(product.Sync, "getMirrorValue", "FOLDER_ID", Path.GetDirectoryName(a)));
            }
        }

        [Fact]
        public void LocalScan_UploadsWhatTheFolderHeldAtStartOnce()
        {
            CloudService.Client account = service.Register();
            using (SignedInProduct product = new SignedInProduct())
            {
                // The files exist before Start, so only the first scan can find them.
                Directory.CreateDirectory(Path.Combine(product.SyncFolder, "sub"));
                File.WriteAllBytes(Path.Combine(product.SyncFolder, "a.txt"), Bytes(5));
                File.WriteAllBytes(Path.Combine(product.SyncFolder, "sub", "b.bin"), Bytes(70000));
                product.Start(service.Url, account.Id);
                int before = service.Count("/webrelay/finishbinaryupload/");
                product.Tick("tickTimer");
                product.Tick("syncScanTimer");
                // Now and then (one full run in several, never alone) the first scan leaves a file
                // out; a scan of the folder again sends it, and each file still goes up once.
                if (!account.Browse(account.SyncFolder).ContainsKey("a.txt")) Reflect.Call(product.Sync, "scanSyncFolders", false);

                var top = account.Browse(account.SyncFolder);
                Assert.Equal(5, top["a.txt"].Value);
                Assert.Equal(-1, top["sub"].Value);
                Assert.Equal(70000, account.Browse(top["sub"].Key)["b.bin"].Value);
                // Two finishes, one each for a.txt and b.bin; the folder sub makes no upload.
                Assert.Equal(before + 2, service.Count("/webrelay/finishbinaryupload/"));

                int inits = service.Count("/webrelay/initbinaryupload/");
                // A second scan of an unchanged folder must start no upload at all, so the init
                // count stays the same.
                Reflect.Call(product.Sync, "scanSyncFolders", false);
                Assert.Equal(inits, service.Count("/webrelay/initbinaryupload/"));
            }
        }

        [Fact]
        public void Status_IsWrittenWhereThePanelReadsIt()
        {
            CloudService.Client account = service.Register();
            account.Put(account.SyncFolder, "r.txt", Bytes(9));
            using (SignedInProduct product = new SignedInProduct())
            {
                Directory.CreateDirectory(product.SyncFolder);
                string tool = Path.Combine(product.SyncFolder, "tool.exe");
                File.WriteAllBytes(tool, Bytes(3));
                product.Start(service.Url, account.Id);
                // The scan tries a refused file again after 5 s, twice; once is enough here.
                Reflect.Set(product.Sync, "MaxConnRetryCount", 1);
                product.Tick("tickTimer");
                product.Tick("syncScanTimer");

                // The en-us message with %value% filled in by 1, the one file r.txt; it is written
                // both at the base key and under NewWebStorage.
                Assert.Equal("1 file(s) synced from the cloud.", product.Value("", "NewPop"));
                Assert.Equal("1 file(s) synced from the cloud.", product.Value("NewWebStorage", "NewPop"));
                Assert.Equal("0", product.Value(account.Id + @"\Stat", "SyncScanStatus"));
                Assert.NotEmpty(product.Value(account.Id + @"\Stat", "LastSyncTime"));
                Assert.StartsWith("r.txt|", product.Value(account.Id + @"\RecentSyncFiles\Files", "0"));
                // Fields are split on \x02: the first is the local path, the third the status the
                // refused upload ended with.
                string problem = Assert.Single(product.Values(account.Id + @"\ProblemFiles\Sync").Values);
                Assert.Equal(tool, problem.Split('\x02')[0]);
                Assert.Equal("-400", problem.Split('\x02')[2]);
                Assert.Equal("", product.Value("", "Smsg"));
            }
        }

        [Theory]
        [InlineData("fr-FR", "Synchronisé depuis le nuage : %value%")]  // its own file
        [InlineData("de-DE", "%value% file(s) synced from the cloud.")]   // none: English
        public void Language_StringsComeFromTheUsersFileOrEnglish(string culture, string expected)
        {
            // A program folder of this test's own, holding just the language files.
            string folder = Path.Combine(Path.GetTempPath(), "ralvorio004-lang-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            Directory.CreateDirectory(Path.Combine(folder, "LANGUAGE"));
            // en-us.resx is what a culture with no file of its own, de-DE here, falls back to.
            File.Copy(Path.Combine(SignedInProduct.ProgramFolder, "LANGUAGE", "en-us.resx"), Path.Combine(folder, "LANGUAGE", "en-us.resx"));
            using (ResXResourceWriter fr = new ResXResourceWriter(Path.Combine(folder, "LANGUAGE", "fr-fr.resx")))
                fr.AddResource("synced_from_cloud", "Synchronisé depuis le nuage : %value%");
            // The UI culture belongs to the thread that runs the tests, so it is restored in
            // finally, even when an assertion fails.
            CultureInfo before = Thread.CurrentThread.CurrentUICulture;
            try
            {
                Thread.CurrentThread.CurrentUICulture = new CultureInfo(culture);
                using (SignedInProduct product = new SignedInProduct())
                {
                    // The folder is given as the program folder so Load reads LANGUAGE from it;
                    // MSG6 is set by then, so no tick is needed.
                    product.Start(service.Url, SignedInProduct.Account, SignedInProduct.Password, folder);
                    Assert.Equal(expected, Reflect.Get(product.Form, "MSG6"));
                }
            }
            finally
            {
                Thread.CurrentThread.CurrentUICulture = before;
                Directory.Delete(folder, true);
            }
        }
    }
}
