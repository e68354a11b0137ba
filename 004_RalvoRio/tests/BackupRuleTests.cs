using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Xunit;

namespace RalvoRioTests
{
    /// <summary>
    /// The rules backup and upload rest on, run in this process as in BackupTests: the schedule
    /// window, initbackup's limit of computers, and what each refusing status of an upload leaves.
    /// </summary>
    [Collection("registry")]
    public class BackupRuleTests
    {
        private readonly CloudService service;

        public BackupRuleTests(CloudService service)
        {
            this.service = service;
        }

        private static string Clock(int minutes)
        {
            return DateTime.Now.AddMinutes(minutes).ToString("HH:mm");
        }

        /// <summary>
        /// With backup on a schedule (DisableBackupAutomation), the scan starts on the listed days
        /// (1 Monday .. 7 Sunday) once the start time has come, and a backup past the stop time is
        /// dropped file by file. The window is set in minutes around now.
        /// </summary>
        [Theory]
        [InlineData("today", -2, 2, true, true)]
        [InlineData("other days", -2, 2, false, false)]
        [InlineData("today", 2, 4, false, false)]
        [InlineData("today", -4, -2, true, false)]
        public void Schedule_BackupRunsOnItsDaysBetweenStartAndStop(string days, int start, int stop, bool scanned, bool uploaded)
        {
            // Near midnight the window would wrap round the day: wait for the new day.
            TimeSpan time = DateTime.Now.TimeOfDay;
            if (time > new TimeSpan(23, 55, 0)) Thread.Sleep(TimeSpan.FromDays(1) - time + TimeSpan.FromMinutes(5));
            else if (time < new TimeSpan(0, 5, 0)) Thread.Sleep(new TimeSpan(0, 5, 0) - time);
            int today = DateTime.Now.DayOfWeek == DayOfWeek.Sunday ? 7 : (int)DateTime.Now.DayOfWeek;
            CloudService.Client account = service.Register();
            using (SignedInProduct product = new SignedInProduct())
            {
                string one = BackupTests.NewFile(product, "one.txt", 3);
                product.Start(service.Url, account.Id);
                string bs = account.Id + @"\BackupSetting";
                BackupTests.Set(product, bs + @"\BackupRule", one, "");
                BackupTests.Set(product, bs, "DisableBackupAutomation", "1");
                BackupTests.Set(product, bs, "BackupDay", days == "today" ? today.ToString()
                    : string.Join(",", Enumerable.Range(1, 7).Where(d => d != today)));
                BackupTests.Set(product, bs, "BackupStartTime", Clock(start));
                BackupTests.Set(product, bs, "BackupStopTime", Clock(stop));
                product.Tick("tickTimer");
                product.Tick("backupScanTimer");

                Assert.Equal(scanned, product.Value(account.Id + @"\Stat", "LastBackupScanTime") != null);
                Assert.Equal(uploaded, account.Browse(BackupTests.ComputerFolder(account)).ContainsKey("one.txt"));
                // The scheduled backup's bubbles, but none once the stop time has passed.
                Assert.Equal(uploaded, (product.Value("", "NewPop") ?? "").StartsWith("Scheduled backup completed at "));
            }
        }

        /// <summary>A computer beyond the package's maxbackuppc gets no backup folder: status 241 marks PCOverLimit.</summary>
        [Fact]
        public void InitBackup_OverTheComputerLimit_SetsPCOverLimit()
        {
            CloudService.Client account = service.Register();
            foreach (string pc in new[] { "pc-1", "pc-2", "pc-3" })
                service.Call("/folder/initbackup/", "<create><token>" + BackupTests.Token(account) + "</token><display>"
                    + Convert.ToBase64String(Encoding.UTF8.GetBytes(pc)) + "</display></create>");
            using (SignedInProduct product = new SignedInProduct())
            {
                string one = BackupTests.NewFile(product, "one.txt", 3);
                product.Start(service.Url, account.Id);
                string bs = account.Id + @"\BackupSetting";
                BackupTests.Set(product, bs + @"\BackupRule", one, "");
                product.Tick("tickTimer");

                Assert.Equal("1", product.Value(bs, "PCOverLimit"));
                Assert.Equal("-10000", product.Value(bs, "PCFolderID"));
                Assert.False(account.Browse("-3").ContainsKey(Environment.MachineName));
            }
        }

        /// <summary>
        /// An upload the web relay refuses, by status: 224 (no space left) stops sync and backup,
        /// 226 only tells the user, 242 (a shared folder over its limit) lists the problem. The
        /// service answers with the status through a relay of the test's own.
        /// </summary>
        [Theory]
        [InlineData(224, "PC224", "Your cloud space is full. Sync and backup have stopped.", "1")]
        [InlineData(226, "PC226", "A file could not be uploaded: the service refused it.", null)]
        [InlineData(242, "PC242", null, null)]
        public void Upload_RefusedByTheRelay_IsHandledByItsStatus(int status, string flag, string bubble, string syncDisabled)
        {
            CloudService.Client account = service.Register();
            using (SignedInProduct product = new SignedInProduct())
            using (HttpListener relay = new HttpListener())
            {
                int port = FreePort();
                relay.Prefixes.Add("http://127.0.0.1:" + port + "/");
                relay.Start();
                relay.BeginGetContext(r =>
                {
                    HttpListenerContext c = relay.EndGetContext(r);
                    byte[] reply = Encoding.UTF8.GetBytes("<initbinaryupload><status>" + status + "</status></initbinaryupload>");
                    c.Response.OutputStream.Write(reply, 0, reply.Length);
                    c.Response.Close();
                }, null);
                object result = UploadThroughRelay(product, account, port);

                Assert.Equal(status, Reflect.Get(result, "Status"));
                Assert.False((bool)Reflect.Get(result, "UpoadOK"));
                Assert.Equal("1", product.Value("", flag));
                Assert.Equal(bubble, product.Value("", "NewPop"));
                Assert.Equal(syncDisabled, product.Value(account.Id + @"\BackupSetting", "DisableSync"));
                Assert.Equal(status == 224 ? "0" : "1", product.Value(account.Id + @"\BackupSetting", "BackupEnable"));
                Assert.Equal(status == 242, product.Values(account.Id + @"\ProblemFiles\Sync").Values.Any(p => p.EndsWith("\x02" + status)));
                Assert.False(account.Browse(account.SyncFolder).ContainsKey("f.txt"));
            }
        }

        /// <summary>
        /// A finish call lost on the network is no finished upload: the file is sent again, and
        /// here the relay refuses it then with 226.
        /// </summary>
        [Fact]
        public void Upload_FinishLostOnTheNetwork_IsSentAgain()
        {
            CloudService.Client account = service.Register();
            using (SignedInProduct product = new SignedInProduct())
            using (HttpListener relay = new HttpListener())
            {
                int port = FreePort(), inits = 0, finishes = 0;
                relay.Prefixes.Add("http://127.0.0.1:" + port + "/");
                relay.Start();
                new Thread(() =>
                {
                    try
                    {
                        while (true)
                        {
                            HttpListenerContext c = relay.GetContext();
                            string reply = "";
                            if (c.Request.Url.AbsolutePath.Contains("/initbinaryupload/"))
                                reply = Interlocked.Increment(ref inits) == 1
                                    ? "<initbinaryupload><status>0</status><offset>8</offset><transid>0123456789abcdef0123456789abcdef</transid></initbinaryupload>"
                                    : "<initbinaryupload><status>226</status></initbinaryupload>";
                            else if (c.Request.Url.AbsolutePath.Contains("/finishbinaryupload/"))
                            {
                                Interlocked.Increment(ref finishes);
                                c.Response.StatusCode = 500;
                            }
                            byte[] bytes = Encoding.UTF8.GetBytes(reply);
                            c.Response.OutputStream.Write(bytes, 0, bytes.Length);
                            c.Response.Close();
                        }
                    }
                    catch (Exception)
                    {
                        // The relay was stopped.
                    }
                }) { IsBackground = true }.Start();
                object result = UploadThroughRelay(product, account, port);

                Assert.Equal(new[] { 2, 1 }, new[] { inits, finishes });
                Assert.Equal(226, Reflect.Get(result, "Status"));
            }
        }

        /// <summary>
        /// A backup whose computer folder was removed on the service: the upload gets 218, the
        /// folder is looked up under the backup area, and, as it is gone, the backup state is reset
        /// (PC218, PCFolderID NOT_EXIST, the chunk lists dropped) for the next start to set it up again.
        /// </summary>
        [Fact]
        public void Upload_218_WithTheComputerFolderGone_ResetsTheBackup()
        {
            CloudService.Client account = service.Register();
            using (SignedInProduct product = new SignedInProduct())
            {
                string one = BackupTests.NewFile(product, "one.txt", 3);
                product.Start(service.Url, account.Id);
                string bs = account.Id + @"\BackupSetting";
                BackupTests.Set(product, bs + @"\BackupRule", one, "");
                product.Tick("tickTimer");
                string computer = BackupTests.ComputerFolder(account);
                Assert.Equal(computer, product.Value(bs, "PCFolderID"));
                string unique = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), product.Name, "UNIQUE");
                File.WriteAllText(Path.Combine(unique, "1.unique"), "");
                Assert.Equal("0", CloudService.Value(service.Call("/folder/remove/", "<remove><token>" + BackupTests.Token(account) + "</token><id>" + computer + "</id></remove>"), "status"));

                object result = Reflect.Call(product.Sync, "uploadFile", one, computer, true, false, true, false);

                Assert.Equal(218, Reflect.Get(result, "Status"));
                Assert.Equal("1", product.Value("", "PC218"));
                Assert.Equal("NOT_EXIST", product.Value(bs, "PCFolderID"));
                Assert.Empty(Directory.GetFiles(unique));
                Assert.Equal("NOT_EXIST", Reflect.Get(product.Sync, "lasterror"));
            }
        }

        /// <summary>
        /// A backup folder whose name a file on the service already holds is passed over, and the
        /// items after it still go up.
        /// </summary>
        [Fact]
        public void Backup_FolderNamedLikeAFileOnTheService_OnlyThatFolderIsPassedOver()
        {
            CloudService.Client account = service.Register();
            using (SignedInProduct product = new SignedInProduct())
            {
                string docs = Path.Combine(product.Root, "docs"), more = Path.Combine(product.Root, "more");
                BackupTests.NewFile(product, "docs/a.txt", 5);
                BackupTests.NewFile(product, "more/b.txt", 6);
                product.Start(service.Url, account.Id);
                string bs = account.Id + @"\BackupSetting";
                BackupTests.Set(product, bs + @"\BackupRule", docs, "");
                BackupTests.Set(product, bs + @"\BackupRule", more, "");
                product.Tick("tickTimer");
                string computer = BackupTests.ComputerFolder(account);
                account.Put(computer, "docs", BackupTests.Bytes(3));
                product.Tick("backupScanTimer");

                var top = account.Browse(computer);
                Assert.Equal(3, top["docs"].Value);
                Assert.Equal(6, account.Browse(top["more"].Key)["b.txt"].Value);
            }
        }

        /// <summary>Signs in, points the web relay at the test's own on port, and syncs up an 8-byte f.txt.</summary>
        private object UploadThroughRelay(SignedInProduct product, CloudService.Client account, int port)
        {
            product.Start(service.Url, account.Id);
            product.Tick("tickTimer");
            Lorravel(product).inwebRelayURL[0] = "http://127.0.0.1:" + port;
            string f = Path.Combine(product.SyncFolder, "f.txt");
            File.WriteAllBytes(f, BackupTests.Bytes(8));
            return Reflect.Call(product.Sync, "uploadFile", f, account.SyncFolder, false, false, true, false);
        }

        private static RalvoRio.Lorravel.ServerURL Lorravel(SignedInProduct product)
        {
            return (RalvoRio.Lorravel.ServerURL)Reflect.Get(product.Form, "SURL1");
        }

        private static int FreePort()
        {
            System.Net.Sockets.TcpListener l = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }
    }
}
