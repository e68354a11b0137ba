/*
 * Starts the local cloud service once for the whole test collection, points the library's registry
 * settings at it, and drives each job of the library the way its callers do. HomeCloud is the
 * xUnit collection fixture. Its constructor starts the service and writes the settings. HomeServer
 * launches the example in server mode on first use, and Client connects a HomeCloudAPI on first
 * use after forcing the home server up. Tests read from both the library's answers and what the
 * service records (Areas, Devices, Lines, files under Data), so one test's registrations remain
 * visible to later tests.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Web.Script.Serialization;
using SelriNex;
using SelriNex.API;
using SelriNex.Data;
using SelriNex.Utility;
using Xunit;

namespace SelriNexTests
{
    /// <summary>
    /// The cloud-service stand-in with the library's settings pointed at it; the home server (the
    /// example's server mode, in a process and home folder of its own, as on another machine) and a
    /// client of the same account connected to it, each made on first use.
    /// </summary>
    public sealed class HomeCloud : IDisposable
    {
        /// <summary>
        /// The service is started with this link, and UpdateCheckReturnsTheNewerVersionsLink
        /// expects it back, so both sides stay in step through this one constant.
        /// </summary>
        public const string UpdateLink = "https://127.0.0.1/SelriNexSetup.exe";
        internal readonly CloudService Service;
        readonly Settings settings;
        Started server;
        HomeCloudAPI client;

        public HomeCloud()
        {
            // Port 50443 matches the remote port of the default tunnel entry "50101,50443;" that
            // the home-server test asserts, and 9.0 is the version the update test expects back.
            Service = CloudService.Start("service", "--port 50443 --account alice:secret --account bob:bobpw --update-version 9.0 --update-link " + UpdateLink);
            // No gateway cached ("Area") from an earlier service.
            settings = new Settings("serviceportal", Service.Portal, "aaespweb", Service.Portal, "localgetway", Service.Portal, "autoupdateurl", Service.Portal,
                                    "serviceportalnotssl", Service.Plain, "omniutilsurl", Service.Reports, "Area", null);
            Environment.SetEnvironmentVariable("AWSSENLOGBACK_URL", Service.Portal);
        }

        /// <summary>
        /// alice's home server "box1", keepalives every second.
        /// </summary>
        internal Started HomeServer
        {
            get
            {
                if (server == null)
                {
                    // The folder is deleted and recreated so the server process never starts with
                    // files left by an earlier run.
                    string home = Path.Combine(Repo.Scratch, "server-home");
                    if (Directory.Exists(home))
                    {
                        Directory.Delete(home, true);
                    }
                    Directory.CreateDirectory(home);
                    // The trailing "box1 1" gives the home server name and a one-second keepalive;
                    // passing a sixth argument makes the example re-arm its timer with that
                    // interval.
                    server = new Started("mono", "\"" + Repo.Example + "\" server alice secret " + Service.Portal + " box1 1", home);
                    // The example prints this line only after registration and just before it
                    // blocks on Enter, so waiting for it means the server is registered and
                    // serving.
                    server.WaitFor("^keepalive every");
                }
                return server;
            }
        }

        /// <summary>
        /// Connected, once the token over the tunnel, the usage reports and the log upload that
        /// follow the call are done.
        /// </summary>
        internal HomeCloudAPI Client
        {
            get
            {
                if (client == null)
                {
                    // Reading HomeServer here forces the server to exist before the client signs
                    // in, because the client needs a registered area to tunnel to.
                    Assert.NotNull(HomeServer);
                    client = new HomeCloudAPI("alice", "secret", "", "");
                    Assert.True(Connect(client), client.natState + "\n" + client.responseMessage);
                    // This is the same completion condition the example waits on (token over the
                    // tunnel, report queue empty, log upload sent), bounded here at 30 seconds.
                    Assert.True(Repo.Until(() => client.clientProfile.isloginfinish && client.clientProfile.sendQ.Count == 0 && client.sr != null, 30), client.responseMessage);
                }
                return client;
            }
        }

        /// <summary>
        /// Polls reConnect as its caller does until it reports a state; true when connected.
        /// </summary>
        internal static bool Connect(HomeCloudAPI client)
        {
            // Polls at most 60 times, 500 ms apart. State 0 means still pending; any other state
            // ends the loop at once, and only 1 counts as connected (a wrong password gives 3).
            for (int poll = 0; poll < 60; poll++)
            {
                int state = client.reConnect();
                if (state != 0)
                {
                    return state == 1;
                }
                Thread.Sleep(500);
            }
            return false;
        }

        public void Dispose()
        {
            // server stays null when no test touched HomeServer, hence the null-conditional call.
            server?.Dispose();
            Service.Dispose();
            settings.Dispose();
        }
    }

    /// <summary>
    /// Every class in the "home cloud" collection shares one HomeCloud instance, and xUnit runs
    /// that collection's tests one after another rather than in parallel.
    /// </summary>
    [CollectionDefinition("home cloud")]
    public class HomeCloudCollection : ICollectionFixture<HomeCloud>
    {
    }

    /// <summary>
    /// The jobs of the library, each as its caller does it, checked by what the stand-in holds and
    /// what the library answers.
    /// </summary>
    [Collection("home cloud")]
    public class JobTests
    {
        readonly HomeCloud home;

        public JobTests(HomeCloud home)
        {
            this.home = home;
        }

        /// <summary>
        /// Produces lower-case hex, the same form as ClientProfile.MD5Pwd, for the pre-hashed
        /// passwords that registration sends.
        /// </summary>
        static string Md5(string text)
        {
            using (MD5 md5 = MD5.Create())
            {
                return string.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(text)).Select(b => b.ToString("x2")));
            }
        }

        /// <summary>
        /// One request line to the tunnel helper serving at the turn address; its status line.
        /// </summary>
        static string Tunnel(int port, string request)
        {
            // Sends a single newline-terminated ASCII line and returns the first line of the
            // reply; the using block closes the connection afterwards.
            using (TcpClient client = new TcpClient("127.0.0.1", port))
            {
                byte[] line = Encoding.ASCII.GetBytes(request + "\n");
                client.GetStream().Write(line, 0, line.Length);
                return new StreamReader(client.GetStream(), Encoding.ASCII).ReadLine();
            }
        }

        [Fact]
        public void HomeServerRegistersServesTheTunnelAndKeepsAlive()
        {
            Started server = home.HomeServer;
            // Single also asserts that exactly one area exists for the account. The device is
            // looked up by the area's guid because the home server takes that guid as its own
            // device id.
            Dictionary<string, object> area = home.Service.Areas().Single(a => (string)a["Owner"] == "alice");
            Dictionary<string, object> device = home.Service.Devices().Single(d => (string)d["Id"] == (string)area["Guid"]);
            Assert.Equal(new object[] { "box1", "2", "box1" }, new[] { area["Name"], device["Status"], device["Name"] });

            // The port string printed by the example comes from CfgClientInit's defaults, because
            // the test never sets asusnatnlPorts.
            Assert.Contains("tunnel ports (local,remote;): 50101,50443;", server.Lines);
            Assert.Equal("200 OK", Tunnel(home.Service.Turn, "PING " + area["Guid"]));
            Assert.Equal("200 OK", Tunnel(home.Service.Turn, "CALL " + area["Guid"] + " 50443"));

            // Each keepalive's answer reaches keepaliveMsg, which the example prints.
            Assert.True(Repo.Until(() => server.Lines.SkipWhile(l => !l.StartsWith("keepalive every")).Count(l => l == "Success") >= 2, 10));
            // The service logs each handled request with its result code; 0 here means a keepalive
            // was accepted.
            Assert.Contains("POST /aae/keepalive 0", home.Service.Lines);
        }

        [Fact]
        public void ClientConnectsThroughTheTunnel()
        {
            // A wrong password already fails inside the constructor, and reConnect then returns 3
            // instead of 0, so a polling caller stops at once.
            HomeCloudAPI wrong = new HomeCloudAPI("alice", "wrong", "", "");
            Assert.Equal("ac or pw error", wrong.natState);
            Assert.Equal(3, wrong.reConnect());

            HomeCloudAPI client = home.Client;
            Assert.Equal(1, client.reConnect());
            // The gateway is built from the local port 50101 of the entry whose remote port is
            // 50443, which is also why its scheme is https.
            Assert.Equal("https://127.0.0.1:50101/sg", client.clientProfile.PWSgw);
            Assert.True(client.clientProfile.isloginfinish);
            Assert.Contains("POST /sg/member/obtaintoken/ 0", home.Service.Lines);

            // After reset, the same object must be able to connect again through ordinary polling.
            client.reset();
            Assert.True(HomeCloud.Connect(client), client.natState);

            Assert.Contains("Success", client.doDeinit());
            // Counts as done once connecting to local port 50101 is refused, meaning doDeinit took
            // the tunnel down, within 5 seconds.
            Assert.True(Repo.Until(() =>
            {
                try
                {
                    new TcpClient("127.0.0.1", 50101).Close();
                    return false;
                }
                catch (SocketException)
                {
                    return true;
                }
            }, 5));
        }

        [Fact]
        public void SleepingHomeServerIsWokenUp()
        {
            // A separate service with its own account. The 2500 ms sleep below is paired with this
            // one-second device timeout so the host goes unheard long enough to count as asleep.
            using (CloudService service = CloudService.Start("wake", "--account carol:carolpw --device-timeout 1"))
            using (new Settings("serviceportal", service.Portal, "aaespweb", service.Portal, "omniutilsurl", service.Reports, "devicedesc", "Realtek PCIe GbE Family Controller"))
            {
                // carol's home server on a wake-capable adapter signs in, registers, reports its
                // profile and then is not heard from: it is asleep.
                ApiProxy api = new ApiProxy();
                // Setting HomeServerName makes isserver true, so this profile signs in with the
                // server's nsdid. The devicedesc setting above gives it the "realtek" adapter
                // description that the host side looks for.
                ClientProfile host = new ClientProfile { asusid = "carol", password = "carolpw", HomeServerName = "carolbox" };
                api.getservicearea(host);
                api.Serverlogin(host);
                api.initattachablearea(host);
                api.listattachablearea(host);
                Assert.Contains("Success", api.updateprofile(host));
                Thread.Sleep(2500);

                // Its adapter wakes it on the wake-up request; it keeps in touch from then on.
                bool awake = true;
                // The thread waits up to 30 seconds for the service to log the wake-up request,
                // then sends a keepalive every 300 ms until awake is cleared.
                Thread adapter = new Thread(() =>
                {
                    Repo.Until(() => service.Lines.Contains("POST /aae/wakeupdevice 0") || !awake, 30);
                    while (awake)
                    {
                        api.keepalive(host);
                        Thread.Sleep(300);
                    }
                });
                // A background thread cannot keep the test process alive if the loop is still
                // running.
                adapter.IsBackground = true;
                adapter.Start();
                try
                {
                    HomeCloudAPI client = new HomeCloudAPI("carol", "carolpw", true, true, "", "");
                    Assert.Contains("WakeUpDevice Success", client.responseMessage);
                    Assert.Equal("wow OK", client.natState);
                }
                finally
                {
                    // Cleared in finally so the keepalive loop stops even when an assertion above
                    // throws.
                    awake = false;
                }
                Dictionary<string, object> device = service.Devices().Single(d => (string)d["Id"] == host.NewGetdeviceid);
                // Exactly one wake is recorded against the host's device.
                Assert.Single((ArrayList)device["Wakes"]);
            }
        }

        [Fact]
        public void UsageReportsArriveInOrder()
        {
            Assert.NotNull(home.Client);
            JavaScriptSerializer json = new JavaScriptSerializer();
            // Reads the service's report log one JSON object per line, keeps this account's
            // reports ("u"), and takes their action names ("a").
            string[] actions = File.ReadAllLines(Path.Combine(home.Service.Data, "health.jsonl"))
                .Select(line => json.Deserialize<Dictionary<string, object>>(line)).Where(report => (string)report["u"] == "alice")
                .Select(report => (string)report["a"]).ToArray();
            string[] queued = { "listattachablearea", "getservicearea", "login", "listprofile", "obtaintoken", "Login Finish" };

            // Other actions may interleave with these, so they are filtered out first. The check
            // then requires these six to come first and in this order.
            Assert.Equal(queued, actions.Where(queued.Contains).Take(queued.Length));
            // natinit and makecall are checked only for presence, not for their position.
            Assert.Contains("natinit", actions);
            Assert.Contains("makecall", actions);
        }

        [Fact]
        public void LogsAreZippedAndUploaded()
        {
            HomeCloudAPI client = home.Client;
            Assert.Equal(0, client.sr.Status);
            string zip = Path.Combine(home.Service.Data, client.sr.RequestToken_return);
            // The uploaded file name is the account, "_PR_", eight digits, a number and ".zip".
            Assert.Matches("^alice_PR_[0-9]{8}_[0-9]+\\.zip$", Path.GetFileName(zip));
            using (ZipArchive archive = ZipFile.OpenRead(zip))
            {
                Assert.Contains("natnlClient.log", archive.Entries.Select(e => e.FullName));
            }
        }

        [Fact]
        public void NewAccountsSignIn()
        {
            ApiProxy api = new ApiProxy();
            Assert.Contains("Success", api.newregister(new ClientProfile { registUserID = "dave", registUserPW = Md5("davepw"), registUserEmail = "dave@mail.example", registUserissEmail = true }));
            Assert.Contains("Success", api.newregister2(new ClientProfile { registUserID = "erin", registUserPW = Md5("erinpw"), registUserEmail = "erin@mail.example" }, "1"));

            foreach (string[] account in new[] { new[] { "dave", "davepw" }, new[] { "erin", "erinpw" } })
            {
                ClientProfile cp = new ClientProfile { asusid = account[0], password = account[1] };
                api.getservicearea(cp);
                Assert.Equal("0", cp.errStateCode);
            }
        }

        [Fact]
        public void OwnerSharesTheArea()
        {
            ApiProxy api = new ApiProxy();
            ClientProfile bob = new ClientProfile { asusid = "bob", password = "bobpw", HomeServerName = "bobbox" };
            api.getservicearea(bob);
            api.Serverlogin(bob);
            api.initattachablearea(bob);
            // The first init succeeds; a second init on the same account is answered with 265
            // instead of 0.
            Assert.Equal("0", bob.errStateCode);
            api.initattachablearea(bob);
            Assert.Equal("265", bob.errStateCode);
            api.listattachablearea(bob);

            bob.inviteeuserid = "alice";
            Assert.Contains("Success", api.queryexistence(bob));
            Assert.Contains("Success", api.invitetoattachablearea(bob));
            Assert.Contains("ListattachableMember Success", api.listattachablemember(bob));
            // Members lists the owner first, then the invitee, and usedspace holds one entry per
            // member in the same order.
            Assert.Equal(new[] { "bob", "alice" }, bob.Members);
            Assert.Equal(new[] { "0", "0" }, bob.usedspace);

            bob.delmember = "alice";
            Assert.Contains("DeleteattachableareaMembe Success", Repo.Answering(() => api.deleteattachableareamember(bob)));
            Assert.Contains("ResetattAchableArea Success", api.resetattachablearea(bob));
            Assert.Contains("attachableareastate : 1", api.attachableareaheartbeat(bob));

            Dictionary<string, object> area = home.Service.Areas().Single(a => (string)a["Owner"] == "bob");
            Assert.Equal(new object[] { "bob" }, ((ArrayList)area["Members"]).ToArray());
            // The service's access code no longer matches the one this profile holds.
            Assert.NotEqual(bob.accesscode, area["AccessCode"]);
        }

        [Fact]
        public void GatewayTokenAndMerchandise()
        {
            // Forces the home server to be registered before the gateway and token requests run.
            Assert.NotNull(home.HomeServer);
            ApiProxy api = new ApiProxy();
            ClientProfile alice = new ClientProfile { asusid = "alice", password = "secret", progkey = "PROGKEY-0123456789-ABCDEF" };

            api.requestservicegateway(alice);
            Assert.Equal(home.Service.Portal, alice.servicegw);
            Assert.Contains("token : ", api.requestToken(alice));
            // requestToken also writes the token to the registry value "token".
            Assert.Equal(alice.token, RegistryKeys.GetRegistryKey("token"));
            Assert.Contains("endtime : ", api.listmerchandise(alice));
        }

        [Fact]
        public void UpdateCheckReturnsTheNewerVersionsLink()
        {
            string version = "";
            // The version is passed by ref and receives the newer version's number, while the
            // return value is its download link.
            Assert.Equal(HomeCloud.UpdateLink, new ApiProxy().autoUpdateURL(new ClientProfile { asusid = "alice" }, ref version));
            Assert.Equal("9.0", version);
        }
    }
}
