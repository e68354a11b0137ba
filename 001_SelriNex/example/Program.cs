using System;
using System.Threading;
using SelriNex;
using SelriNex.Utility;

namespace SelriNexExample
{
    /// <summary>
    /// Does what the library's caller does:
    ///   client &lt;account&gt; &lt;password&gt; &lt;service address&gt; [wow]
    ///     creates HomeCloudAPI (with wake-up when "wow" is given) and polls reConnect() until it
    ///     reports a state; once connected it waits for what follows the call (the token over the
    ///     tunnel, the usage reports, the log upload) and closes the tunnel with doDeinit();
    ///   server &lt;account&gt; &lt;password&gt; &lt;service address&gt; [home server name [keepalive seconds]]
    ///     creates HomeCloudServerAPI, registers it as the account's area the first time, and
    ///     prints each keepalive until Enter (or the end of its input).
    /// The service address (e.g. https://127.0.0.1:5443) goes into the library's settings: the
    /// portal, the first AAE address, the local gateway and the update feed, and
    /// &lt;address&gt;/omniutils for the health reports.
    /// </summary>
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length < 4 || (args[0] != "client" && args[0] != "server"))
            {
                Console.Error.WriteLine("usage: SelriNexExample.exe client <account> <password> <service address> [wow]");
                Console.Error.WriteLine("       SelriNexExample.exe server <account> <password> <service address> [home server name [keepalive seconds]]");
                return 2;
            }
            string address = args[3].TrimEnd('/');
            foreach (string name in new[] { "serviceportal", "serviceportalnotssl", "aaespweb", "localgetway", "autoupdateurl" })
            {
                RegistryKeys.SetRegistryKey(name, address);
            }
            RegistryKeys.SetRegistryKey("omniutilsurl", address + "/omniutils");

            if (args[0] == "client")
            {
                HomeCloudAPI client = new HomeCloudAPI(args[1], args[2], true, args.Length > 4 && args[4] == "wow", "", "");
                int state = 0;
                for (int poll = 0; poll < 60 && state == 0; poll++)
                {
                    state = client.reConnect();
                    Console.WriteLine("reConnect " + state + ", natState " + client.natState);
                    if (state == 0)
                    {
                        Thread.Sleep(1000);
                    }
                }
                for (int wait = 0; state == 1 && wait < 200 && !(client.clientProfile.isloginfinish && client.clientProfile.sendQ.Count == 0 && client.sr != null); wait++)
                {
                    Thread.Sleep(100);
                }
                Console.WriteLine(client.responseMessage);
                Console.WriteLine("natState: " + client.natState);
                if (!string.IsNullOrEmpty(client.clientProfile.posterror))
                {
                    Console.WriteLine("last request error: " + client.clientProfile.posterror.Split('\n')[0]);
                }
                if (state == 1)
                {
                    Console.WriteLine("token over the tunnel: " + (client.clientProfile.isloginfinish ? "yes" : "no"));
                    Console.WriteLine("log upload: " + (client.sr == null ? "not sent" : "status " + client.sr.Status + " " + client.sr.RequestToken_return));
                    Console.WriteLine("doDeinit: " + client.doDeinit());
                    // Its DEINIT_OK event starts the SDK again, on threads of its own: let them run
                    // before the process ends.
                    Thread.Sleep(1000);
                }
                return state == 1 ? 0 : 1;
            }

            HomeCloudServerAPI server = new HomeCloudServerAPI(args[1], args[2], args.Length > 4 ? args[4] : Environment.MachineName);
            server.keepaliveMsg += message => Console.WriteLine(message);
            Console.WriteLine(server.responseMessage);
            // The home server's setup registers it once: an account without an area gets one whose
            // guid is this server's device id, which the server then takes as its own (and reports
            // its profile under the area's name).
            if (server.clientProfile.attachableareaid == "")
            {
                Console.WriteLine(server.apiproxy.initattachablearea(server.clientProfile));
                Console.WriteLine(server.apiproxy.listattachablearea(server.clientProfile));
                Console.WriteLine(server.apiproxy.updateprofile(server.clientProfile));
            }
            if (!string.IsNullOrEmpty(server.clientProfile.posterror))
            {
                Console.WriteLine("last request error: " + server.clientProfile.posterror.Split('\n')[0]);
            }
            if (args.Length > 5)
            {
                // Another interval: the timer is armed again (and keeps its first handler too).
                server.clientProfile.keepaliveSecond = Convert.ToInt32(args[5]);
                server.keepalive(server.clientProfile);
            }
            Console.WriteLine("tunnel ports (local,remote;): " + server.asusnatPort);
            Console.WriteLine("keepalive every " + server.clientProfile.keepaliveSecond + " s; Enter ends");
            Console.ReadLine();
            return 0;
        }
    }
}
