// Stand-in for asusnatnls_test.exe, the server end of the NAT-tunnel SDK that
// HomeCloudServerAPI starts (Utility/asusnatnl.cs runNatServer) with --config-file=<UAS.cfg>.
// It reads that file ("--name value" lines: device-id, turn-srv, srv-port, log-file) and serves
// the server end of the tunnel on loopback at the first turn-srv: "PING <device id>" is answered
// "200 OK" and the connection is held open while the helper runs (the client's keepalive);
// "CALL <device id> <port>" is answered "200 OK" and piped to 127.0.0.1:<port> when the port is one
// of the srv-port values; a wrong device id gets "404 Not Found", another port "403 Forbidden", a
// port nobody serves "503 Service Unavailable" (the protocol of stubs/NatSdk/natsdkclient.cs).
// Under Mono the library's kill by name (KillNatServer before each start) can't find it, so it ends
// when its parent process does, and a helper started again takes over from the one still serving
// at the turn-srv: it sends that one "QUIT", which ends it, and then serves there itself.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace NatnlServer
{
    static class Program
    {
        static Dictionary<string, List<string>> config = new Dictionary<string, List<string>>();
        static string logFile;

        static int Main(string[] args)
        {
            string parent = parentId();
            string configFile = null;
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i].StartsWith("--config-file="))
                {
                    configFile = args[i].Substring("--config-file=".Length).Trim('"');
                }
                else if (args[i] == "--config-file" && i + 1 < args.Length)
                {
                    configFile = args[++i];
                }
            }
            if (configFile == null)
            {
                Console.Error.WriteLine("usage: asusnatnls_test --config-file=<file>");
                return 2;
            }
            foreach (string line in File.ReadAllLines(configFile))
            {
                string text = line.Trim();
                if (!text.StartsWith("--"))
                {
                    continue;
                }
                int space = text.IndexOf(' ');
                string name = space < 0 ? text.Substring(2) : text.Substring(2, space - 2);
                if (!config.ContainsKey(name))
                {
                    config[name] = new List<string>();
                }
                config[name].Add(space < 0 ? "" : text.Substring(space + 1).Trim());
            }
            logFile = first("log-file");

            string turn = first("turn-srv");
            if (turn == "" || first("device-id") == "")
            {
                log("no turn-srv or device-id in " + configFile);
                return 1;
            }
            IPEndPoint at = new IPEndPoint(IPAddress.Parse(turn.Substring(0, turn.LastIndexOf(':'))), Convert.ToInt32(turn.Substring(turn.LastIndexOf(':') + 1)));
            TcpListener listener = new TcpListener(at);
            for (int tries = 0; ; tries++)
            {
                try
                {
                    listener.Start();
                    break;
                }
                catch (SocketException e)
                {
                    if (tries == 50)
                    {
                        log("cannot serve at " + turn + ": " + e.Message);
                        return 1;
                    }
                    if (tries == 0)
                    {
                        quit(at);
                    }
                    Thread.Sleep(100);
                }
            }
            log("serving " + first("device-id") + " at " + turn);
            watchParent(parent);
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                background(() => serve(client));
            }
        }

        static void serve(TcpClient client)
        {
            try
            {
                NetworkStream stream = client.GetStream();
                StringBuilder line = new StringBuilder();
                int b;
                while ((b = stream.ReadByte()) > 0 && b != '\n')
                {
                    line.Append((char)b);
                }
                string[] request = line.ToString().Trim().Split(' ');
                log(line.ToString().Trim());
                if (request[0] == "QUIT")
                {
                    log("replaced by a new helper");
                    Environment.Exit(0);
                }
                if (request.Length < 2 || request[1] != first("device-id"))
                {
                    answer(client, "404 Not Found");
                    client.Close();
                    return;
                }
                if (request[0] == "PING")
                {
                    answer(client, "200 OK");
                    // Held open until the caller hangs up or this helper ends.
                    stream.CopyTo(Stream.Null);
                    client.Close();
                    return;
                }
                if (request[0] != "CALL" || request.Length < 3 || !config.ContainsKey("srv-port") || !config["srv-port"].Contains(request[2]))
                {
                    answer(client, "403 Forbidden");
                    client.Close();
                    return;
                }
                TcpClient service = new TcpClient();
                try
                {
                    service.Connect(IPAddress.Loopback, Convert.ToInt32(request[2]));
                }
                catch (SocketException)
                {
                    answer(client, "503 Service Unavailable");
                    client.Close();
                    return;
                }
                answer(client, "200 OK");
                background(() => pipe(client, service));
                pipe(service, client);
            }
            catch (Exception e)
            {
                log(e.Message);
                client.Close();
            }
        }

        static void answer(TcpClient client, string status)
        {
            byte[] line = Encoding.ASCII.GetBytes(status + "\n");
            client.GetStream().Write(line, 0, line.Length);
            log(status);
        }

        static void pipe(TcpClient from, TcpClient to)
        {
            try
            {
                from.GetStream().CopyTo(to.GetStream());
            }
            catch (Exception)
            {
            }
            from.Close();
            to.Close();
        }

        /// <summary>
        /// Asks the helper serving at the address to end.
        /// </summary>
        static void quit(IPEndPoint at)
        {
            try
            {
                using (TcpClient other = new TcpClient())
                {
                    other.Connect(at);
                    byte[] line = Encoding.ASCII.GetBytes("QUIT\n");
                    other.GetStream().Write(line, 0, line.Length);
                }
            }
            catch (SocketException)
            {
            }
        }

        /// <summary>
        /// Ends the helper once it has been handed to another parent (its own has ended, and had
        /// already when the parent read at the start is init's); Linux only, through /proc.
        /// </summary>
        static void watchParent(string parent)
        {
            if (parent == null)
            {
                return;
            }
            background(() =>
            {
                while (parentId() == parent && parent != "1")
                {
                    Thread.Sleep(1000);
                }
                log("parent process ended");
                Environment.Exit(0);
            });
        }

        static string parentId()
        {
            try
            {
                foreach (string line in File.ReadAllLines("/proc/self/status"))
                {
                    if (line.StartsWith("PPid:"))
                    {
                        return line.Substring(5).Trim();
                    }
                }
            }
            catch (Exception)
            {
            }
            return null;
        }

        static string first(string name)
        {
            return config.ContainsKey(name) ? config[name][0] : "";
        }

        static void log(string message)
        {
            try
            {
                if (!string.IsNullOrEmpty(logFile))
                {
                    File.AppendAllText(logFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " " + message + Environment.NewLine);
                }
            }
            catch (Exception)
            {
            }
        }

        static void background(ThreadStart work)
        {
            Thread thread = new Thread(work);
            thread.IsBackground = true;
            thread.Start();
        }
    }
}
