using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml;
using Xunit;

namespace RalvoRioTests
{
    /// <summary>The tests that share the machine's registry run one after another, with one cloud service.</summary>
    [CollectionDefinition("registry")]
    public class RegistryCollection : ICollectionFixture<CloudService>
    {
    }

    /// <summary>
    /// The cloud-service stand-in (stubs/CloudService) with a data folder of its own, its certificate
    /// trusted for this process (cert-sync --user). It refuses uploads of .exe files, and the account
    /// reset004 must reset its password. Each test signs up an account of its own (Register).
    /// </summary>
    public sealed class CloudService : IDisposable
    {
        public const string MustReset = "reset004";
        private static readonly string testDir = Path.GetDirectoryName(new Uri(typeof(CloudService).Assembly.CodeBase).LocalPath);
        private static readonly string dll = Path.GetFullPath(Path.Combine(testDir, "..", "..", "..", "..", "..", "stubs", "CloudService", "bin",
            new DirectoryInfo(testDir).Parent.Name, "net10.0", "CloudService.dll"));
        // One certificate for every run on this machine, so a trust store takes one entry only.
        private static readonly string keptCert = Path.Combine(Path.GetTempPath(), "ralvorio004-cloudservice-cert");

        public readonly string Data = Path.Combine(Path.GetTempPath(), "ralvorio004-cs-" + Guid.NewGuid().ToString("N").Substring(0, 8));
        public readonly string Url;
        private readonly string cert;
        private readonly Process process;
        private readonly List<string> output = new List<string>();

        public CloudService()
        {
            // The program's threads wait on requests that the pool completes; the test host's pool
            // starts small and would make them wait seconds for a thread.
            ThreadPool.SetMinThreads(64, 64);
            Directory.CreateDirectory(Data);
            foreach (string pem in new[] { "cert.pem", "key.pem" })
                if (File.Exists(Path.Combine(keptCert, pem))) File.Copy(Path.Combine(keptCert, pem), Path.Combine(Data, pem));
            ProcessStartInfo start = new ProcessStartInfo("dotnet", "\"" + dll + "\" --data \"" + Data + "\" --port 0 --account " + MustReset + ":x --must-reset "
                + MustReset + " --blacklist exe");
            start.UseShellExecute = false;
            start.RedirectStandardOutput = true;
            process = Process.Start(start);
            // Its per-request log would fill the pipe if it were not read.
            process.OutputDataReceived += (s, e) => { if (e.Data != null) lock (output) output.Add(e.Data); };
            process.BeginOutputReadLine();
            string ready = null;
            for (int i = 0; i < 300 && ready == null && !process.HasExited; i++)
            {
                Thread.Sleep(100);
                lock (output) ready = output.FirstOrDefault(l => l.StartsWith("CloudService ready"));
            }
            if (ready == null) throw new Exception("the cloud-service stand-in did not start: " + dll);
            Url = Regex.Match(ready, @"https://127\.0\.0\.1:\d+").Value;
            cert = ready.Substring(ready.IndexOf(" cert ") + 6);
            Directory.CreateDirectory(keptCert);
            foreach (string pem in new[] { "cert.pem", "key.pem" })
                if (!File.Exists(Path.Combine(keptCert, pem))) File.Copy(Path.Combine(Data, pem), Path.Combine(keptCert, pem));
            Trust(null);
        }

        /// <summary>Adds the certificate to Mono's trust store of a HOME (null: this process's).</summary>
        public void Trust(string home)
        {
            ProcessStartInfo sync = new ProcessStartInfo("cert-sync", "--quiet --user \"" + cert + "\"");
            sync.UseShellExecute = false;
            if (home != null) sync.EnvironmentVariables["HOME"] = home;
            using (Process p = Process.Start(sync)) p.WaitForExit();
        }

        /// <summary>
        /// The requests served so far, as the stand-in logs them ("METHOD /path/ status"); a request
        /// of the test's own, once logged, tells that the log has caught up with those before it.
        /// </summary>
        public string[] Requests
        {
            get
            {
                Func<int> marks = () => { lock (output) return output.Count(l => l.StartsWith("POST /member/queryexistence/")); };
                int before = marks();
                Call("/member/queryexistence/", "<queryexistence><userid>" + MustReset + "</userid></queryexistence>");
                for (int i = 0; i < 100 && marks() == before; i++) Thread.Sleep(50);
                lock (output) return output.Skip(1).Where(l => !l.StartsWith("POST /member/queryexistence/")).ToArray();
            }
        }

        public int Count(string path)
        {
            return Requests.Count(r => r.Split(' ')[1].StartsWith(path));
        }

        internal string Call(string path, string body, byte[] data = null)
        {
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(Url + path);
            request.Method = body == null && data == null ? "GET" : "POST";
            byte[] bytes = data ?? (body == null ? null : Encoding.UTF8.GetBytes(body));
            if (bytes != null)
                using (Stream s = request.GetRequestStream()) s.Write(bytes, 0, bytes.Length);
            using (WebResponse response = request.GetResponse())
            using (StreamReader reader = new StreamReader(response.GetResponseStream()))
                return reader.ReadToEnd();
        }

        internal static string Value(string xml, string name)
        {
            Match m = Regex.Match(xml, "<" + name + ">([^<]*)</" + name + ">");
            return m.Success ? m.Groups[1].Value : "";
        }

        internal static string Hex(byte[] hash)
        {
            return string.Concat(hash.Select(b => b.ToString("x2")));
        }

        /// <summary>A new account with SignedInProduct.Password, signed in for the test's own calls.</summary>
        public Client Register()
        {
            string id = "u" + Guid.NewGuid().ToString("N").Substring(0, 10);
            string hash = Hex(MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(SignedInProduct.Password)));
            Assert.Equal("0", Value(Call("/member/newregister/", "<newregister><userid>" + id + "</userid><hashpwd>" + hash + "</hashpwd></newregister>"), "status"));
            return new Client(this, id, Value(Call("/member/requesttoken/", "<aaa><userid>" + id + "</userid><hashpwd>" + hash + "</hashpwd></aaa>"), "token"));
        }

        public void Dispose()
        {
            try
            {
                process.Kill();
                process.WaitForExit(5000);
            }
            catch (InvalidOperationException)
            {
            }
            Directory.Delete(Data, true);
        }

        /// <summary>Another client of an account: puts content on the service through its protocol, in plain XML.</summary>
        public sealed class Client
        {
            private readonly CloudService service;
            public readonly string Id;
            private readonly string token;

            internal Client(CloudService service, string id, string token)
            {
                this.service = service;
                Id = id;
                this.token = token;
            }

            private static string B64(string name)
            {
                return Convert.ToBase64String(Encoding.UTF8.GetBytes(name));
            }

            public string SyncFolder
            {
                get { return Value(service.Call("/folder/getmysyncfolder/", "<getmysyncfolder><token>" + token + "</token></getmysyncfolder>"), "id"); }
            }

            /// <summary>Where the service keeps the bytes of a file.</summary>
            public string Blob(string id)
            {
                return Path.Combine(service.Data, "accounts", Id, "files", id);
            }

            /// <summary>Whether an upload transaction is still open on the service.</summary>
            public bool Pending(string tx)
            {
                return File.Exists(Path.Combine(service.Data, "accounts", Id, "uploads", tx + ".json"));
            }

            public string CreateFolder(string parent, string name)
            {
                return Value(service.Call("/folder/create/", "<create><token>" + token + "</token><parent>" + parent + "</parent><display>" + B64(name) + "</display></create>"), "id");
            }

            /// <summary>Starts an upload (init) and sends the first count bytes (resume); the transaction id.</summary>
            public string Begin(string parent, string name, byte[] bytes, int count, long mtime = 0, string id = "")
            {
                string at = mtime > 0 ? Uri.EscapeDataString("<x-timeforsynccheck>" + mtime + "</x-timeforsynccheck>") : "";
                string tx = Value(service.Call("/webrelay/initbinaryupload/?tk=" + token + "&na=" + Uri.EscapeDataString(B64(name)) + "&fs=" + bytes.Length
                    + "&pa=" + parent + "&fi=" + id + "&sg=" + Hex(SHA512.Create().ComputeHash(bytes)) + "&at=" + at, null), "transid");
                service.Call("/webrelay/resumebinaryupload/?tk=" + token + "&tx=" + tx, null, bytes.Take(count).ToArray());
                return tx;
            }

            /// <summary>Uploads a file (init, resume, finish), or a new version of the file id; its sync time is mtime (unix seconds) when given. The file id.</summary>
            public string Put(string parent, string name, byte[] bytes, long mtime = 0, string id = "")
            {
                string tx = Begin(parent, name, bytes, bytes.Length, mtime, id);
                return Value(service.Call("/webrelay/finishbinaryupload/?tk=" + token + "&tx=" + tx, null), "fileid");
            }

            public string Rename(string id, string name)
            {
                return Value(service.Call("/file/rename/", "<rename><token>" + token + "</token><id>" + id + "</id><display>" + B64(name) + "</display></rename>"), "status");
            }

            public string Remove(string id)
            {
                return Value(service.Call("/file/remove/", "<remove><token>" + token + "</token><id>" + id + "</id></remove>"), "status");
            }

            /// <summary>What a folder holds: name → id and size (-1 for a folder).</summary>
            public Dictionary<string, KeyValuePair<string, long>> Browse(string folder)
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(service.Call("/folder/browse/", "<browse><token>" + token + "</token><folderid>" + folder + "</folderid></browse>"));
                Dictionary<string, KeyValuePair<string, long>> items = new Dictionary<string, KeyValuePair<string, long>>();
                foreach (XmlNode n in doc.SelectNodes("browse/file|browse/folder"))
                    items[Encoding.UTF8.GetString(Convert.FromBase64String(n["display"].InnerText))] =
                        new KeyValuePair<string, long>(n["id"].InnerText, n.Name == "file" ? long.Parse(n["size"].InnerText) : -1);
                return items;
            }
        }
    }
}
