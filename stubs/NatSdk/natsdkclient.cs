// Stand-in for natsdkclient, the managed client of the NAT-tunnel SDK (a native ICE/STUN/TURN
// library that can't be had here) which HomeCloudAPI drives. It is compiled into SelriNex, because
// its cp field is the library's ClientProfile.
//
// The tunnel runs over TCP on loopback. The far end is the first "turn-srv" of the config set by
// setConfig; there the server end (the tunnel helper stand-in in stubs/NatnlServer, started by
// HomeCloudServerAPI) answers "PING <device id>" and "CALL <device id> <remote port>" with a status
// line ("200 OK", "404 Not Found", ...) and, after a CALL, pipes the connection to that port.
// make_call listens on the local port of each "local,remote;" pair of cp.asusnatnlPorts and carries
// each connection to the remote port through the far end. State texts are raised on a background
// thread, as the SDK raises them, and written to natnlClient.log.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using SelriNex.Data;

namespace SelriNex.Utility
{
    /// <summary>
    /// Calls go in this order: setConfig, then natinit, which needs device-id and turn-srv, marks
    /// the client initialized and writes the detected NAT type into cp, so cp must be assigned
    /// first. make_call checks only that natinit succeeded, not registration; it hands out
    /// increasing call ids and records each in calls, under the sync lock, together with the
    /// listeners and the PING connection the call opens. hangup and deinit take entries out of
    /// calls and close what they hold, and keep closes any part that arrives for a call already
    /// removed, so a call ended mid-setup stops at once.
    /// </summary>
    public class natsdkclient
    {
        public delegate void natnalStateHender(string state);
        public event natnalStateHender natnalStateEvent;

        public ClientProfile cp;

        private static readonly string[] natTypes = { "unknown", "err_unknown", "open", "blocked", "symmetric_udp", "full_cone", "symmetric", "restricted", "port restricted" };

        private List<string> config = new List<string>();
        private readonly object sync = new object();
        private bool inited = false;
        private bool registered = false;
        private int nattype = 0;
        private int nextCallId = 0;
        private Dictionary<int, List<object>> calls = new Dictionary<int, List<object>>();

        /// <summary>
        /// Takes "name;value" settings (device-id, dest-device-id, sip-srv, stun-srv, turn-srv).
        /// </summary>
        public void setConfig(List<string> settings)
        {
            config = new List<string>(settings);
        }

        public string natinit()
        {
            lock (sync)
            {
                if (setting("device-id") == "" || setting("turn-srv") == "")
                {
                    raise("NATNL_TNL_EVENT_INIT_FAILED" + Environment.NewLine + "state_text = no device-id or turn-srv in the config");
                    return "natnl_lib_init Fail";
                }
                inited = true;
                registered = false;
            }
            nattype = Call_natnl_detect_nat_type(setting("stun-srv"));
            cp.publicip = nattype == 2 ? host(setting("stun-srv")) : "";
            cp.nattype = nattype;
            cp.macaddr = cp.HCMAC;
            raise("NATNL_TNL_EVENT_NAT_TYPE_DETECTED" + Environment.NewLine + "nat_type " + nattype + " is " + natTypes[nattype],
                  "NATNL_TNL_EVENT_INIT_OK");
            return "natnl_lib_init Success";
        }

        public string Call_natnl_reg_device()
        {
            lock (sync)
            {
                if (!inited)
                {
                    return "natnl_reg_device Fail, not initialized";
                }
                if (registered)
                {
                    return "natnl_reg_device Fail, already registered";
                }
                registered = true;
                return "natnl_reg_device Success";
            }
        }

        /// <summary>
        /// Starts the call and returns; MAKECALL_OK or MAKECALL_FAILED follows.
        /// </summary>
        public string Call_natnl_make_call()
        {
            int callId;
            lock (sync)
            {
                if (!inited)
                {
                    return "natnl_make_call Fail, not initialized";
                }
                callId = nextCallId++;
                calls[callId] = new List<object>();
            }
            background(() => makeCall(callId));
            return "natnl_make_call Success, call_id " + callId;
        }

        public string Call_natnl_hangup_call(int callId)
        {
            List<object> parts;
            lock (sync)
            {
                if (!calls.TryGetValue(callId, out parts))
                {
                    return "natnl_hangup_call Fail, no call " + callId;
                }
                calls.Remove(callId);
            }
            close(parts);
            return "natnl_hangup_call Success";
        }

        /// <summary>
        /// There is no NAT between loopback addresses: a STUN server on loopback gives 2 (open),
        /// any other 0 (unknown).
        /// </summary>
        public int Call_natnl_detect_nat_type(string stunServer)
        {
            IPAddress address;
            return IPAddress.TryParse(host(stunServer), out address) && IPAddress.IsLoopback(address) ? 2 : 0;
        }

        public string Call_natnl_lib_deinit()
        {
            List<List<object>> open;
            lock (sync)
            {
                open = new List<List<object>>(calls.Values);
                calls.Clear();
                inited = false;
                registered = false;
            }
            open.ForEach(close);
            raise("NATNL_TNL_EVENT_DEINIT_OK");
            return "natnl_lib_deinit Success";
        }

        private void makeCall(int callId)
        {
            string dest = setting("dest-device-id");
            string status = "408 Request Timeout";
            TcpClient control = null;
            try
            {
                control = farEnd("PING " + dest, out status);
                if (status.StartsWith("200"))
                {
                    foreach (string pair in cp.asusnatnlPorts.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        TcpListener listener = new TcpListener(IPAddress.Loopback, Convert.ToInt32(pair.Split(',')[0]));
                        listener.Start();
                        if (!keep(callId, listener))
                        {
                            control.Close();
                            return;
                        }
                        string remote = pair.Split(',')[1];
                        background(() => accept(listener, "CALL " + dest + " " + remote));
                    }
                }
            }
            catch (Exception e)
            {
                if (status.StartsWith("200"))
                {
                    status = "500 " + e.Message;
                }
            }
            if (!status.StartsWith("200"))
            {
                if (control != null)
                {
                    control.Close();
                }
                Call_natnl_hangup_call(callId);
                raise("NATNL_TNL_EVENT_MAKECALL_FAILED" + Environment.NewLine + callState(callId, status, "0 is unknown"));
                return;
            }
            keep(callId, control);
            raise("NATNL_TNL_EVENT_MAKECALL_OK" + Environment.NewLine + callState(callId, status, "1 is tcp"));

            // The far end keeps the PING connection open for as long as it serves; its end is the
            // tunnel's keepalive timeout.
            try
            {
                control.GetStream().Read(new byte[1], 0, 1);
            }
            catch (Exception)
            {
            }
            bool live;
            lock (sync)
            {
                live = calls.ContainsKey(callId);
            }
            if (live)
            {
                List<object> parts;
                lock (sync)
                {
                    parts = new List<object>(calls[callId]);
                }
                close(parts);
                raise("NATNL_TNL_EVENT_KA_TIMEOUT" + Environment.NewLine + "call_id " + callId);
            }
        }

        private string callState(int callId, string status, string tnlType)
        {
            return "state_code = " + status.Split(' ')[0] + Environment.NewLine +
                   "state_text = " + status.Substring(status.IndexOf(' ') + 1) + Environment.NewLine +
                   "session_id " + callId + Environment.NewLine +
                   "tnl_type " + tnlType + Environment.NewLine +
                   "nat_type " + nattype + " is " + natTypes[nattype];
        }

        private void accept(TcpListener listener, string call)
        {
            try
            {
                while (true)
                {
                    TcpClient local = listener.AcceptTcpClient();
                    background(() =>
                    {
                        string status;
                        TcpClient far = null;
                        try
                        {
                            far = farEnd(call, out status);
                        }
                        catch (Exception)
                        {
                            status = "";
                        }
                        if (!status.StartsWith("200"))
                        {
                            local.Close();
                            if (far != null)
                            {
                                far.Close();
                            }
                            return;
                        }
                        background(() => pipe(local, far));
                        pipe(far, local);
                    });
                }
            }
            catch (Exception)
            {
                // The listener was closed by hangup or deinit.
            }
        }

        /// <summary>
        /// Connects to the far end, sends the request line and reads the status line.
        /// </summary>
        private TcpClient farEnd(string request, out string status)
        {
            string far = setting("turn-srv");
            TcpClient client = new TcpClient();
            client.Connect(host(far), Convert.ToInt32(far.Substring(far.LastIndexOf(':') + 1)));
            NetworkStream stream = client.GetStream();
            byte[] line = Encoding.ASCII.GetBytes(request + "\n");
            stream.Write(line, 0, line.Length);
            StringBuilder reply = new StringBuilder();
            int b;
            while ((b = stream.ReadByte()) > 0 && b != '\n')
            {
                reply.Append((char)b);
            }
            status = reply.ToString().Trim();
            return client;
        }

        private static void pipe(TcpClient from, TcpClient to)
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

        private bool keep(int callId, object part)
        {
            lock (sync)
            {
                if (calls.ContainsKey(callId))
                {
                    calls[callId].Add(part);
                    return true;
                }
            }
            close(new List<object> { part });
            return false;
        }

        private static void close(List<object> parts)
        {
            foreach (object part in parts)
            {
                if (part is TcpListener)
                {
                    ((TcpListener)part).Stop();
                }
                else
                {
                    ((TcpClient)part).Close();
                }
            }
        }

        private string setting(string name)
        {
            foreach (string entry in config)
            {
                if (entry.Split(';')[0] == name)
                {
                    return entry.Split(';')[1].Trim();
                }
            }
            return "";
        }

        private static string host(string address)
        {
            return address.Contains(":") ? address.Substring(0, address.LastIndexOf(':')) : address;
        }

        private void raise(params string[] states)
        {
            background(() =>
            {
                foreach (string state in states)
                {
                    try
                    {
                        string folder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\asushomecloud\\natnl\\";
                        Directory.CreateDirectory(folder);
                        File.AppendAllText(folder + "natnlClient.log", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " " + state + Environment.NewLine);
                    }
                    catch (Exception)
                    {
                    }
                    if (natnalStateEvent != null)
                    {
                        natnalStateEvent(state);
                    }
                }
            });
        }

        private static void background(ThreadStart work)
        {
            Thread thread = new Thread(work);
            thread.IsBackground = true;
            thread.Start();
        }
    }
}
