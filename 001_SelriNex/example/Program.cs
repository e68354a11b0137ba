using System;
using System.Threading;
using SelriNex;
using SelriNex.Utility;

namespace SelriNexExample
{
    /// <summary>
    /// Does what the library's caller does:
    ///   client &lt;account&gt; &lt;password&gt; &lt;service address&gt;
    ///     creates HomeCloudAPI and polls reConnect() until it reports a state;
    ///   server &lt;account&gt; &lt;password&gt; &lt;service address&gt; [home server name]
    ///     creates HomeCloudServerAPI and prints each keepalive until Enter.
    /// The service address (e.g. https://127.0.0.1:5443) goes into the library's settings: the
    /// portal, the first AAE address and the local gateway, and &lt;address&gt;/omniutils for the
    /// health reports.
    /// </summary>
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length < 4 || (args[0] != "client" && args[0] != "server"))
            {
                Console.Error.WriteLine("usage: SelriNexExample.exe client|server <account> <password> <service address> [home server name]");
                return 2;
            }
            string address = args[3].TrimEnd('/');
            foreach (string name in new[] { "serviceportal", "serviceportalnotssl", "aaespweb", "localgetway" })
            {
                RegistryKeys.SetRegistryKey(name, address);
            }
            RegistryKeys.SetRegistryKey("omniutilsurl", address + "/omniutils");

            if (args[0] == "client")
            {
                HomeCloudAPI client = new HomeCloudAPI(args[1], args[2], "", "");
                int state = 0;
                for (int poll = 0; poll < 30 && state == 0; poll++)
                {
                    state = client.reConnect();
                    Console.WriteLine("reConnect " + state + ", natState " + client.natState);
                    if (state == 0)
                    {
                        Thread.Sleep(1000);
                    }
                }
                Console.WriteLine(client.responseMessage);
                Console.WriteLine("natState: " + client.natState);
                if (!string.IsNullOrEmpty(client.clientProfile.posterror))
                {
                    Console.WriteLine("last request error: " + client.clientProfile.posterror.Split('\n')[0]);
                }
                return state == 1 ? 0 : 1;
            }

            HomeCloudServerAPI server = new HomeCloudServerAPI(args[1], args[2], args.Length > 4 ? args[4] : Environment.MachineName);
            server.keepaliveMsg += message => Console.WriteLine(message);
            Console.WriteLine(server.responseMessage);
            if (!string.IsNullOrEmpty(server.clientProfile.posterror))
            {
                Console.WriteLine("last request error: " + server.clientProfile.posterror.Split('\n')[0]);
            }
            Console.WriteLine("keepalive every " + server.clientProfile.keepaliveSecond + " s; Enter ends");
            Console.ReadLine();
            return 0;
        }
    }
}
