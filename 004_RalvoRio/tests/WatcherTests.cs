using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using Microsoft.Win32;
using Xunit;

namespace RalvoRioTests
{
    /// <summary>
    /// The sync folder's watcher while the program runs (Form1's handlers on the watcher that the
    /// sign-in tick sets up), against the cloud-service stand-in; then its drop rules and the mirror
    /// records its renames and deletes keep.
    /// </summary>
    [Collection("registry")]
    public class WatcherTests
    {
        private readonly CloudService service;

        public WatcherTests(CloudService service)
        {
            this.service = service;
        }

        /// <summary>A rename as a file manager does it (Mono's File.Move links and unlinks, which the watcher sees as a create and a delete).</summary>
        [DllImport("libc", SetLastError = true)]
        private static extern int rename(string oldpath, string newpath);

        private static byte[] Bytes(int count)
        {
            return Enumerable.Range(0, count).Select(i => (byte)(i * 3)).ToArray();
        }

        /// <summary>Waits until the condition holds (the watcher's uploads run on threads of their own).</summary>
        private static void Until(Func<bool> condition, string what, int seconds = 20)
        {
            for (int i = 0; i < seconds * 10 && !condition(); i++) Thread.Sleep(100);
            Assert.True(condition(), what);
        }

        /// <summary>The sign-in tick and the first sync scan, then the sync folder's watcher on, as the running program has it.</summary>
        private SignedInProduct Running(CloudService.Client account)
        {
            SignedInProduct product = new SignedInProduct();
            product.Start(service.Url, account.Id);
            product.Tick("tickTimer");
            product.Tick("syncScanTimer");
            Watch(product, true);
            return product;
        }

        private static void Watch(SignedInProduct product, bool on)
        {
            ((FileSystemWatcher)Reflect.Get(product.Form, "fsw")).EnableRaisingEvents = on;
        }

        [Fact]
        public void Watcher_SendsNewChangedRenamedDeletedAndMovedItems_NotItsOwnDownloads()
        {
            CloudService.Client account = service.Register();
            string sync = account.SyncFolder;
            string tgt = account.CreateFolder(sync, "tgt");
            string nd = account.CreateFolder(sync, "nd");
            account.Put(nd, "in.txt", Bytes(3));
            using (SignedInProduct product = Running(account))
            {
                string folder = product.SyncFolder;
                Func<string, string, long> size = (parent, name) => account.Browse(parent).TryGetValue(name, out var e) ? e.Value : -2;

                // What 002's MoveToSync leaves: a time-named folder with copies in it (the first event since the start).
                // Mono raises the watcher's events at once on several threads, and what comes under a new folder
                // within 0.5 s of it is left to the folder's upload: the files come after that here.
                string moved = Path.Combine(folder, "20250101_120000");
                Directory.CreateDirectory(moved);
                Until(() => size(sync, "20250101_120000") == -1, "a new folder is uploaded");
                Thread.Sleep(600);
                File.WriteAllBytes(Path.Combine(moved, "a.txt"), Bytes(4));
                File.WriteAllBytes(Path.Combine(moved, "b.txt"), Bytes(5));
                Until(() => size(sync, "20250101_120000") == -1 && size(account.Browse(sync)["20250101_120000"].Key, "b.txt") == 5
                    && size(account.Browse(sync)["20250101_120000"].Key, "a.txt") == 4, "the new folder's files are uploaded");
                string movedId = account.Browse(sync)["20250101_120000"].Key;

                File.WriteAllBytes(Path.Combine(folder, "n1.txt"), Bytes(10));
                Until(() => size(sync, "n1.txt") == 10, "a new file is uploaded");
                string n1 = account.Browse(sync)["n1.txt"].Key;

                Thread.Sleep(1000);   // the mirror keeps whole seconds: a change in the same second counts as synced
                using (FileStream s = new FileStream(Path.Combine(folder, "n1.txt"), FileMode.Append)) s.Write(Bytes(7), 0, 7);
                Until(() => size(sync, "n1.txt") == 17, "a changed file is uploaded again");
                Assert.Equal(n1, account.Browse(sync)["n1.txt"].Key);

                // The program's own downloads are not sent back.
                account.Put(sync, "svc.txt", Bytes(6));
                int uploads = service.Count("/webrelay/initbinaryupload/");
                Reflect.Call(product.Form, "syncScanTimer_Tick", null, null);
                Assert.Equal(Bytes(6), File.ReadAllBytes(Path.Combine(folder, "svc.txt")));
                Thread.Sleep(1000);
                Assert.Equal(uploads, service.Count("/webrelay/initbinaryupload/"));

                // A folder moved while a sync from the service runs (the program parks a delete only
                // then, and a create of the same name within 0.5 s makes it a move) is moved on the service.
                int moves = service.Count("/folder/move/"), removes = service.Count("/folder/remove/");
                Reflect.Set(product.Sync, "syncFromServerinProcess", true);
                Directory.Move(Path.Combine(folder, "nd"), Path.Combine(folder, "tgt", "nd"));
                Until(() => account.Browse(tgt).ContainsKey("nd"), "a move is a move");
                Reflect.Set(product.Sync, "syncFromServerinProcess", false);
                Thread.Sleep(1500);   // the parked delete of the moved folder would go out after 1 s
                Assert.Equal(nd, account.Browse(tgt)["nd"].Key);
                Assert.True(account.Browse(nd).ContainsKey("in.txt"));
                Assert.False(account.Browse(sync).ContainsKey("nd"));
                Assert.Equal(moves + 1, service.Count("/folder/move/"));
                Assert.Equal(removes, service.Count("/folder/remove/"));

                Assert.Equal(0, rename(Path.Combine(folder, "n1.txt"), Path.Combine(folder, "r1.txt")));
                Until(() => account.Browse(sync).TryGetValue("r1.txt", out var r) && r.Key == n1 && size(sync, "n1.txt") == -2, "a rename is a rename");

                File.Delete(Path.Combine(moved, "a.txt"));
                Until(() => size(movedId, "a.txt") == -2, "a delete is a remove");

                Watch(product, false);
            }
        }

        /// <summary>
        /// What the watcher drops before it hands a new item on (Form1.fsw_Created, as the watcher
        /// calls it): an item in a folder left out of this computer (UnSyncRule), an Office temp
        /// file (hidden .tmp or .doc; hidden = a dot name here), the file the sync just downloaded
        /// (LastDownloadFile: the download's path and time). An item it keeps is the last event.
        /// </summary>
        [Theory]
        [InlineData("skipped/x.txt", true)]
        [InlineData(".~wrl0001.tmp", true)]
        [InlineData(".budget.doc", true)]
        [InlineData("last.txt", true)]
        [InlineData("kept.txt", false)]
        public void Created_DropsUnsyncedFolderOfficeTempAndLastDownload(string name, bool dropped)
        {
            CloudService.Client account = service.Register();
            account.Put(account.SyncFolder, "seed.txt", Bytes(1));   // not a new account: no sample files come in
            using (SignedInProduct product = new SignedInProduct())
            {
                product.Start(service.Url, account.Id);
                using (RegistryKey rule = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\" + product.Name + @"\" + account.Id + @"\BackupRule\UnSyncRule"))
                {
                    rule.SetValue("skipped", "");
                    rule.Flush();
                }
                product.Tick("tickTimer");
                string path = Path.Combine(product.SyncFolder, name);
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                File.WriteAllBytes(path, Bytes(8));
                File.SetLastWriteTimeUtc(path, new DateTime(2024, 1, 1, 0, 0, 0, DateTimeKind.Utc));
                if (name == "last.txt")
                    using (RegistryKey setting = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\" + product.Name + @"\" + account.Id + @"\BackupSetting"))
                    {
                        setting.SetValue("LastDownloadFile", product.SyncFolder + @"\last.txt" + "1704067200");
                        setting.Flush();
                    }

                Reflect.Call(product.Form, "fsw_Created", null, new FileSystemEventArgs(WatcherChangeTypes.Created, Path.GetDirectoryName(path), Path.GetFileName(path)));

                Assert.Equal(dropped, (string)Reflect.Get(product.Form, "lastEvent") != "CREATE|" + path);
                if (dropped) return;
                Until(() => account.Browse(account.SyncFolder).ContainsKey(name), "the kept file is uploaded");
                Thread.Sleep(1000);   // the upload's thread records it, then ends
            }
        }

        /// <summary>
        /// A rename (Form1.fsw_Renamed) renames the item on the service and moves its mirror
        /// records to the new name: a file's id and time, a folder's id and the records of what it
        /// holds. When the service no longer has the item (218), the parent's records are reset
        /// so that the next scan rebuilds them.
        /// </summary>
        [Theory]
        [InlineData("file")]
        [InlineData("folder")]
        [InlineData("gone on the service")]
        public void Renamed_MovesTheMirrorRecordsOrResetsTheParent(string item)
        {
            CloudService.Client account = service.Register();
            string docs = account.CreateFolder(account.SyncFolder, "docs");
            string inside = account.Put(docs, "in.txt", Bytes(2));
            string f = account.Put(account.SyncFolder, "f.txt", Bytes(3), 1700000000);
            using (SignedInProduct product = new SignedInProduct())
            {
                product.Start(service.Url, account.Id);
                product.Tick("tickTimer");
                product.Tick("syncScanTimer");
                Func<string, string, object> mirror = (section, path) => Reflect.Call(product.Sync, "getMirrorValue", section, Path.Combine(product.SyncFolder, path));
                string from = item == "folder" ? "docs" : "f.txt", to = item == "folder" ? "papers" : "g.txt";
                if (item == "gone on the service") account.Remove(f);
                if (item == "folder") Directory.Move(Path.Combine(product.SyncFolder, from), Path.Combine(product.SyncFolder, to));
                else File.Move(Path.Combine(product.SyncFolder, from), Path.Combine(product.SyncFolder, to));

                Reflect.Call(product.Form, "fsw_Renamed", null, new RenamedEventArgs(WatcherChangeTypes.Renamed, product.SyncFolder, to, from));

                var there = account.Browse(account.SyncFolder);
                if (item == "file")
                {
                    Assert.Equal(f, there["g.txt"].Key);
                    Assert.Equal(f, mirror("FILE_ID", "g.txt"));
                    Assert.Equal("1700000000", mirror("FILE_MODIFIEDTIME", "g.txt"));
                    Assert.Equal("1", mirror("PRESENTATION", "g.txt"));
                    Assert.Equal("", mirror("FILE_ID", "f.txt"));
                    Assert.Equal("", mirror("FILE_MODIFIEDTIME", "f.txt"));
                }
                else if (item == "folder")
                {
                    Assert.Equal(docs, there["papers"].Key);
                    Assert.Equal(docs, mirror("FOLDER_ID", "papers"));
                    Assert.Equal("", mirror("FOLDER_ID", "docs"));
                    Assert.Equal(inside, mirror("FILE_ID", "papers/in.txt"));
                }
                else
                {
                    Assert.False(there.ContainsKey("g.txt"));
                    Assert.Equal("0", Reflect.Call(product.Sync, "getMirrorValue", "FOLDER_ID", product.SyncFolder));
                    Assert.Equal("0", Reflect.Call(product.Sync, "getMirrorValue", "PRESENTATION", product.SyncFolder));
                }
            }
        }

        /// <summary>
        /// A delete (Form1.fsw_Deleted) removes the item on the service and forgets its mirror
        /// records (a folder's, those of what it held too). When the remove fails, the item stays
        /// recorded, its folder is marked as not synced and the miss is counted for the next scan.
        /// </summary>
        [Theory]
        [InlineData("file")]
        [InlineData("folder")]
        [InlineData("gone on the service")]
        public void Deleted_ForgetsTheMirrorRecordsOrMarksTheParent(string item)
        {
            CloudService.Client account = service.Register();
            string docs = account.CreateFolder(account.SyncFolder, "docs");
            account.Put(docs, "in.txt", Bytes(2));
            string f = account.Put(account.SyncFolder, "f.txt", Bytes(3));
            using (SignedInProduct product = new SignedInProduct())
            {
                product.Start(service.Url, account.Id);
                product.Tick("tickTimer");
                product.Tick("syncScanTimer");
                Func<string, string, object> mirror = (section, path) => Reflect.Call(product.Sync, "getMirrorValue", section, Path.Combine(product.SyncFolder, path));
                object data = Reflect.Get(product.Sync, "OBPD");
                long missed = (long)Reflect.Get(data, "EventInOffLine");
                string name = item == "folder" ? "docs" : "f.txt";
                if (item == "gone on the service") account.Remove(f);
                if (item == "folder") Directory.Delete(Path.Combine(product.SyncFolder, name), true);
                else File.Delete(Path.Combine(product.SyncFolder, name));

                Reflect.Call(product.Form, "fsw_Deleted", null, new FileSystemEventArgs(WatcherChangeTypes.Deleted, product.SyncFolder, name));

                Assert.False(account.Browse(account.SyncFolder).ContainsKey(name));
                if (item == "file")
                {
                    Assert.Equal("", mirror("FILE_ID", "f.txt"));
                    Assert.Equal("", mirror("FILE_MODIFIEDTIME", "f.txt"));
                }
                else if (item == "folder")
                {
                    Assert.Equal("", mirror("FOLDER_ID", "docs"));
                    Assert.Equal("", mirror("FILE_ID", "docs/in.txt"));
                }
                else
                {
                    Assert.Equal(f, mirror("FILE_ID", "f.txt"));
                    Assert.Equal("1", mirror("PRESENTATION", "f.txt"));
                    Assert.Equal("0", Reflect.Call(product.Sync, "getMirrorValue", "PRESENTATION", product.SyncFolder));
                    Assert.Equal(missed + 1, Reflect.Get(data, "EventInOffLine"));
                }
            }
        }
    }
}
