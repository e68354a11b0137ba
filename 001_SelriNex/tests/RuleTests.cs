/*
 * Pins down how HomeCloudAPI and ApiProxy turn the service's XML answers into states, messages and
 * profile fields. Each Capture is a loopback service that returns a fixed reply and records the
 * headers and bodies it receives. A test builds a client with Idle, points one profile address at
 * a Capture's Url, makes one call, then checks natState, errStateCode, the code from reConnect or
 * profile values. Private members are reached through reflection: Raise invokes the SDK state
 * handler, and one test backdates the start field.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Net;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using SelriNex;
using SelriNex.API;
using SelriNex.Data;
using Xunit;

namespace SelriNexTests
{
    /// <summary>
    /// A plain HTTP service on loopback that answers each request with the reply given for its
    /// path (and a "status: 200" header) and keeps the headers it got.
    /// </summary>
    sealed class Capture : IDisposable
    {
        /// <summary>
        /// Serves only the Url + "/" prefix, so each Capture answers just the requests sent to its
        /// own port.
        /// </summary>
        readonly HttpListener listener = new HttpListener();
        readonly Func<string, string> reply;
        /// <summary>
        /// The port comes from Repo.FreePort and is fixed for the life of the instance; the prefix
        /// added in the constructor needs the trailing slash that HttpListener requires.
        /// </summary>
        public readonly string Url = "http://127.0.0.1:" + Repo.FreePort();
        /// <summary>
        /// Filled by the listener thread; tests read index 0 as the first request this Capture got,
        /// so each test sends one request per Capture.
        /// </summary>
        public readonly List<NameValueCollection> Headers = new List<NameValueCollection>();
        public readonly List<string> Bodies = new List<string>();

        public Capture(Func<string, string> reply)
        {
            this.reply = reply;
            listener.Prefixes.Add(Url + "/");
            listener.Start();
            // Requests are served one at a time; the loop ends only when GetContext throws after
            // Dispose closes the listener.
            Thread thread = new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        HttpListenerContext context = listener.GetContext();
                        // The whole request body is read before anything is recorded, so Bodies
                        // holds the full text the client sent.
                        string sent = new StreamReader(context.Request.InputStream).ReadToEnd();
                        // One lock guards both lists, so Headers[i] and Bodies[i] always belong to
                        // the same request.
                        lock (Headers)
                        {
                            Headers.Add(context.Request.Headers);
                            Bodies.Add(sent);
                        }
                        // The reply is chosen by the path alone; the query string never reaches
                        // the reply function.
                        byte[] body = Encoding.UTF8.GetBytes(reply(context.Request.Url.AbsolutePath));
                        // Health reports are judged by this header rather than by the body, which
                        // is why an empty reply still counts as success.
                        context.Response.Headers["status"] = "200";
                        context.Response.OutputStream.Write(body, 0, body.Length);
                        // Closing the response ends it, so the client's read completes and the
                        // loop can take the next request.
                        context.Response.Close();
                    }
                }
                catch (Exception)
                {
                    // The listener was stopped.
                }
            });
            // A background thread does not keep the test process alive if a Capture is never
            // disposed.
            thread.IsBackground = true;
            thread.Start();
        }

        public void Dispose()
        {
            // Closing makes the blocked GetContext throw; the catch swallows it and the thread
            // ends.
            listener.Close();
        }
    }

    /// <summary>
    /// The rules the jobs rest on: how the service's answers map to the library's messages and
    /// states, where each request goes, and which gateway the tunnel's ports give.
    /// </summary>
    public class RuleTests
    {
        /// <summary>
        /// The health reports' address, which no test here sends to; without one (the setting
        /// missing) every answer would be taken for a health report's.
        /// </summary>
        const string Reports = "http://127.0.0.1:9/omniutils";

        /// <summary>
        /// A client that sent nothing (no password): its state is set by each test.
        /// </summary>
        static HomeCloudAPI Idle()
        {
            // The empty password makes do_listattachablearea fail before sending, as
            // NoPasswordIsAnAccountError shows.
            HomeCloudAPI client = new HomeCloudAPI("u1", "", "", "");
            // Set so that no answer in these tests is taken for a health report's.
            client.clientProfile.omniutilsurl = Reports;
            return client;
        }

        [Theory]
        [InlineData("0", "listattachablearea OK")]
        [InlineData("2", "ac or pw error")]
        [InlineData("999", "listattachablearea fail")]
        public void ListattachableareaStatusGivesTheState(string status, string state)
        {
            // Only the status varies; the other fields are fixed so the success case can check how
            // each one is copied into the profile.
            using (Capture portal = new Capture(path => "<listattachablearea><status>" + status + "</status><attachablearea><attachableareaid>7</attachableareaid>" +
                "<attachableareaname>box1</attachableareaname><areaguid>GUID</areaguid><accesscode>ac1</accesscode><devicemanagerhost>127.0.0.1:9</devicemanagerhost>" +
                "</attachablearea><expiredtime>2030-01-01 00:00:00</expiredtime></listattachablearea>"))
            {
                HomeCloudAPI client = Idle();
                client.clientProfile.password = "pw";
                client.clientProfile.serviceportal = portal.Url;

                // The call returns true only for status "0"; "2" and "999" both fail but give
                // different states.
                Assert.Equal(status == "0", client.do_listattachablearea());
                Assert.Equal(state, client.natState);
                // The raw status is kept in errStateCode even when the call fails.
                Assert.Equal(status, client.clientProfile.errStateCode);
                if (status == "0")
                {
                    Assert.Equal(new[] { "https://127.0.0.1:9", "GUID", "7", "ac1", "box1" }, new[] { client.clientProfile.aaespweb, client.clientProfile.NewGetdeviceidHost,
                        client.clientProfile.attachableareaid, client.clientProfile.laas["7"], client.clientProfile.devicename });
                }
            }
        }

        [Fact]
        public void NoPasswordIsAnAccountError()
        {
            HomeCloudAPI client = Idle();
            // No Capture exists here, so the account error is decided without any request.
            Assert.False(client.do_listattachablearea());
            Assert.Equal("ac or pw error", client.natState);
            // The "ac or pw error" state maps to reconnect code 3.
            Assert.Equal(3, client.reConnect());
        }

        [Theory]
        [InlineData("0", "login OK")]
        [InlineData("1", "login fail")]
        public void LoginStatusGivesTheState(string status, string state)
        {
            using (Capture aae = new Capture(path => "<login><status>" + status + "</status><cusid>10001</cusid><userticket>UT</userticket><deviceticket>DT</deviceticket>" +
                "<deviceid>DEV</deviceid><deviceticketexpiretime>2030-01-01</deviceticketexpiretime><stuninfo>127.0.0.1:1</stuninfo><turninfo>127.0.0.1:2</turninfo></login>"))
            {
                HomeCloudAPI client = Idle();
                client.clientProfile.aaespweb = aae.Url;

                Assert.Equal(status == "0", client.do_login());
                Assert.Equal(state, client.natState);
                Assert.Equal(status, client.clientProfile.errStateCode);
                // On failure the text fields stay empty and the stun and turn lists get no entry,
                // so Find(s => true), which returns the first element or null, yields null.
                string[] signedIn = status == "0" ? new[] { "10001", "UT", "DT", "DEV", "127.0.0.1:1", "127.0.0.1:2" } : new[] { "", "", "", "", null, null };
                ClientProfile cp = client.clientProfile;
                Assert.Equal(signedIn, new[] { cp.cusid, cp.userticket, cp.deviceticket, cp.NewGetdeviceidClient, cp.AAE_stuninfo.Find(s => true), cp.AAE_turninfo.Find(s => true) });
            }
        }

        /// <summary>
        /// The home server is the profile with the area's guid: online at 2, asleep and wakeable at 4
        /// on a realtek or intel adapter; before sign-in is finished any other status is noted.
        /// </summary>
        [Theory]
        [InlineData("2", "", true, "", false)]
        [InlineData("4", "realtek pcie gbe family controller", true, "realtek", true)]
        [InlineData("4", "intel(r) ethernet connection", true, "intel", true)]
        [InlineData("0", "eth0", false, "", true)]
        public void ListprofileFindsTheHomeServer(string status, string desc, bool listed, string desctype, bool notTwo)
        {
            // The listing holds two profiles; the home server is picked by deviceid matching
            // NewGetdeviceidHost ("HOST"), not by order or name.
            using (Capture aae = new Capture(path => "<listprofile><status>0</status>" +
                "<profile><deviceid>OTHER</deviceid><devicename>pc</devicename><deviceip>127.0.0.1</deviceip><devicestatus>2</devicestatus><devicenat /><devicedesc>intel</devicedesc></profile>" +
                "<profile><deviceid>HOST</deviceid><devicename>box1</devicename><deviceip>127.0.0.1</deviceip><devicestatus>" + status + "</devicestatus><devicenat />" +
                "<devicedesc>" + desc + "</devicedesc></profile></listprofile>"))
            {
                HomeCloudAPI client = Idle();
                client.clientProfile.aaespweb = aae.Url;
                client.clientProfile.NewGetdeviceidHost = "HOST";

                // Only status "2" or "4" counts as listed; "0" returns false even though the host
                // profile is present.
                Assert.Equal(listed, client.do_listprofile());
                // Presence is recorded separately from the return value, so it is true in every
                // case here.
                Assert.True(client.clientProfile.isHostExist);
                // In the status "4" cases the adapter text is reduced to "realtek" or "intel"; the
                // other cases here give an empty type.
                Assert.Equal(new[] { status, desctype }, new[] { client.clientProfile.devicestatus, client.clientProfile.devicedesctype });
                // The note is written for every status other than "2", including the wakeable "4".
                Assert.Equal(notTwo, client.responseMessage.Contains("listprofile Statusnot2"));
            }
        }

        [Fact]
        public void ListprofileWithoutTheHomeServer()
        {
            using (Capture aae = new Capture(path => "<listprofile><status>0</status><profile><deviceid>OTHER</deviceid><devicename>pc</devicename>" +
                "<deviceip>127.0.0.1</deviceip><devicestatus>2</devicestatus><devicenat /><devicedesc /></profile></listprofile>"))
            {
                HomeCloudAPI client = Idle();
                client.clientProfile.aaespweb = aae.Url;
                client.clientProfile.NewGetdeviceidHost = "HOST";
                // The listing holds only OTHER, so no profile matches the host id.
                client.do_listprofile();

                Assert.False(client.clientProfile.isHostExist);
                // Without the host, wake-on-LAN fails and leaves "not HostExist", which reconnect
                // reports as 5.
                Assert.False(client.do_wow(false));
                Assert.Equal("not HostExist", client.natState);
                Assert.Equal(5, client.reConnect());
            }
        }

        [Theory]
        [InlineData("0", "Success")]
        [InlineData("501", "Success")]
        [InlineData("2", "Authentication Fail")]
        [InlineData("5", "Authorization Fail")]
        [InlineData("255", "The input is illegal")]
        [InlineData("249", "The account is not existed")]
        [InlineData("260", "The attachable area ID is not existed")]
        [InlineData("999", "General Error")]
        [InlineData("7", "InviteToAttachableArea Fail , status =7")]
        public void InviteStatusGivesTheMessage(string status, string message)
        {
            // Each status is answered by the portal, so the mapping is checked without
            // HomeCloudAPI.
            using (Capture portal = new Capture(path => "<invitetoattachablearea><status>" + status + "</status></invitetoattachablearea>"))
            {
                ClientProfile cp = new ClientProfile { asusid = "u1", password = "pw", attachableareaid = "7", inviteeuserid = "u2", serviceportal = portal.Url, omniutilsurl = Reports };
                // Contains rather than Equal, because the returned text may carry more than the
                // message; "0" and "501" both give "Success", and an unmapped status such as "7"
                // gets the generic text with the status appended.
                Assert.Contains(message, new ApiProxy().invitetoattachablearea(cp));
                // As with the other calls, the raw status is kept whatever the message.
                Assert.Equal(status, cp.errStateCode);
            }
        }

        /// <summary>
        /// Each end state is reported on every call until reset or an SDK event changes it; a
        /// started call waits for its event.
        /// </summary>
        [Theory]
        [InlineData("make call OK", 1)]
        [InlineData("nat limit", 4)]
        [InlineData("ac or pw error", 3)]
        [InlineData("offline", 2)]
        [InlineData("not HostExist", 5)]
        [InlineData("makecall finish", 0)]
        public void ReConnectReportsTheState(string state, int reported)
        {
            HomeCloudAPI client = Idle();
            client.natState = state;
            // Calling twice shows that reading the state does not consume or reset it.
            Assert.Equal(reported, client.reConnect());
            Assert.Equal(reported, client.reConnect());
        }

        /// <summary>
        /// Hands the client an SDK state text, as the SDK's event does.
        /// </summary>
        static void Raise(HomeCloudAPI client, string state)
        {
            // Looked up by name as a private instance method, so renaming the handler makes
            // GetMethod return null and every test that uses Raise fail.
            typeof(HomeCloudAPI).GetMethod("natnalclientStateChange", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(client, new object[] { state });
        }

        /// <summary>
        /// The init report gives the whole time the init took, here more than two seconds.
        /// </summary>
        [Fact]
        public void InitReportGivesTheWholeTime()
        {
            using (Capture reports = new Capture(path => ""))
            {
                HomeCloudAPI client = Idle();
                client.clientProfile.omniutilsurl = reports.Url;
                // Backdating start by 2.5 seconds means the elapsed time reported must be at least
                // 2500.
                typeof(HomeCloudAPI).GetField("start", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(client, DateTime.Now.AddSeconds(-2.5));
                // The init-OK event triggers an init report to omniutilsurl, which here is the
                // Capture.
                Raise(client, "NATNL_TNL_EVENT_INIT_OK");

                // The report can arrive after Raise returns, so the test waits until the first
                // body is recorded.
                Assert.True(Repo.Until(() => reports.Bodies.Count > 0, 10));
                // Takes the digits of the "et" field from the JSON body; the range 2500 to 60000
                // allows for the backdated 2.5 s plus slow runs.
                Assert.InRange(int.Parse(Regex.Match(reports.Bodies[0], "\"et\":\"(\\d+)\"").Groups[1].Value), 2500, 60000);
            }
        }

        /// <summary>
        /// A keepalive timeout hangs up the call its call_id line names, whatever lines follow.
        /// </summary>
        [Fact]
        public void KeepaliveTimeoutHangsUpItsCall()
        {
            HomeCloudAPI client = Idle();
            // A fresh file name per run ensures the assertion reads only the lines this test
            // wrote.
            client.log = new SelriNex.Utility.Log("ka-timeout-" + Guid.NewGuid().ToString("N") + ".log");
            // The state text has several lines: the event name first, then call_id and session_id;
            // only the call_id value chooses the call.
            Raise(client, "NATNL_TNL_EVENT_KA_TIMEOUT" + Environment.NewLine + "call_id 3" + Environment.NewLine + "session_id 3");

            Assert.Contains(",call id = 3,", File.ReadAllText(client.log.logfilename));
        }

        /// <summary>
        /// Requests to the AAE carry its cookie, the health reports the sid header, the others the
        /// portal's cookie; a health report is answered by the "status: 200" header.
        /// </summary>
        [Fact]
        public void RequestsAreRoutedByAddress()
        {
            using (Capture aae = new Capture(path => "<getservicearea><status>0</status><servicearea>127.0.0.1:9</servicearea></getservicearea>"))
            using (Capture reports = new Capture(path => ""))
            using (Capture portal = new Capture(path => "<listattachablearea><status>0</status><expiredtime /></listattachablearea>"))
            {
                // Each header gets a distinct marker value so it can be traced to the request it
                // reached.
                ClientProfile cp = new ClientProfile { asusid = "u1", password = "pw", sid = "10001", authorization = "AUTH", AAEcookie = "AAE=1", cookie = "PORTAL=1",
                    aaespweb = aae.Url, omniutilsurl = reports.Url, serviceportal = portal.Url };
                ApiProxy api = new ApiProxy();
                api.getservicearea(cp);
                // "Success" depends on the reports Capture sending the "status: 200" header, since
                // its body is empty.
                Assert.Contains("Success", api.omniutils(cp, "natinit", "0", "2020-01-01 00:00:00", "5", false));
                api.listattachablearea(cp);

                // The AAE request carries Authorization and the AAE cookie but no sid.
                Assert.Equal(new[] { "AUTH", "AAE=1", null }, new[] { aae.Headers[0]["Authorization"], aae.Headers[0]["Cookie"], aae.Headers[0]["sid"] });
                // The health report carries Authorization and sid but no cookie.
                Assert.Equal(new[] { "AUTH", null, "10001" }, new[] { reports.Headers[0]["Authorization"], reports.Headers[0]["Cookie"], reports.Headers[0]["sid"] });
                // The portal request carries Authorization and the portal cookie but no sid.
                Assert.Equal(new[] { "AUTH", "PORTAL=1", null }, new[] { portal.Headers[0]["Authorization"], portal.Headers[0]["Cookie"], portal.Headers[0]["sid"] });
            }
        }

        /// <summary>
        /// The home server's gateway is the local end of the port forwarded to its remote 50443
        /// (https) or 80/8080 (http); the last such entry wins, others leave it as it was.
        /// </summary>
        [Theory]
        [InlineData("50101,50443;", "https://127.0.0.1:50101/sg")]
        [InlineData("50102,80;", "http://127.0.0.1:50102/sg")]
        [InlineData("50103,8080;", "http://127.0.0.1:50103/sg")]
        [InlineData("50104,22;", "")]
        [InlineData("50105,80;50106,50443;", "https://127.0.0.1:50106/sg")]
        public void TunnelPortsGiveTheGateway(string ports, string gateway)
        {
            HomeCloudAPI client = Idle();
            client.clientProfile.asusnatnlPorts = ports;
            // With this state reconnect returns 0 and takes the tunnel ports, which sets the
            // gateway.
            client.natState = "wow OK";

            Assert.Equal(0, client.reConnect());
            // The port list is copied as given, whether or not it yields a gateway.
            Assert.Equal(ports, client.asusnatPort);
            // "50104,22;" names no web port, so PWSgw keeps its empty start value; in
            // "50105,80;50106,50443;" the later 50443 entry wins and gives https on 50106.
            Assert.Equal(gateway, client.clientProfile.PWSgw);
        }
    }
}
