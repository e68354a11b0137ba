/*
 * Supports the tests that start real programs. Repo finds the built programs from the test
 * assembly's own folder and offers a free port, a polling wait and an automatic answerer for
 * message boxes. Started runs a program and collects its standard output asynchronously into a
 * locked list. WaitFor polls that list through Repo.Until until a line matches. CloudService
 * builds on Started: it waits for the stub's ready line, takes its URLs from that line, and reads
 * the JSON data file the stub keeps in a fresh scratch folder.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web.Script.Serialization;
using System.Windows.Forms;

namespace SelriNexTests
{
    /// <summary>
    /// Paths of the repository's parts as built beside this test assembly.
    /// </summary>
    static class Repo
    {
        // CodeBase: where the test assembly was built (Location is the runner's shadow copy).
        static readonly string testDir = Path.GetDirectoryName(new Uri(typeof(Repo).Assembly.CodeBase).LocalPath);
        /// <summary>
        /// Five levels up from the build folder, which is expected to be
        /// &lt;root&gt;\001_SelriNex\tests\bin\&lt;configuration&gt;\&lt;framework&gt;.
        /// </summary>
        public static readonly string Root = Path.GetFullPath(Path.Combine(testDir, "..", "..", "..", "..", ".."));
        /// <summary>
        /// The configuration folder's name (for example Debug) is reused, so the example program
        /// and the stub are taken from the same configuration as the tests.
        /// </summary>
        static readonly string configuration = new DirectoryInfo(testDir).Parent.Name;
        public static readonly string Example = Path.Combine(Root, "001_SelriNex", "example", "bin", configuration, "net48", "SelriNexExample.exe");
        public static readonly string CloudService = Path.Combine(Root, "stubs", "CloudService", "bin", configuration, "net10.0", "CloudService.dll");
        public static readonly string Scratch = Path.Combine(Path.GetTempPath(), "selrinex-tests");

        /// <summary>
        /// Port 0 lets the system pick a free loopback port. The listener is stopped at once, so
        /// only the number is kept for another program to bind.
        /// </summary>
        public static int FreePort()
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        /// <summary>
        /// Checks done() before any sleep, so a condition that already holds returns true at once.
        /// Otherwise it polls every 100 ms and returns false once the deadline on the local clock
        /// has passed.
        /// </summary>
        public static bool Until(Func<bool> done, int seconds)
        {
            DateTime end = DateTime.Now.AddSeconds(seconds);
            while (!done())
            {
                if (DateTime.Now > end)
                {
                    return false;
                }
                Thread.Sleep(100);
            }
            return true;
        }

        /// <summary>
        /// Runs a call that shows a message box and answers the box as its user would (OK/Cancel).
        /// </summary>
        public static T Answering<T>(Func<T> call)
        {
            // Read by the helper thread on every round. The finally block below clears it whether
            // call returns or throws, so the helper stops after its current round.
            bool running = true;
            Thread user = new Thread(() =>
            {
                while (running)
                {
                    Thread.Sleep(100);
                    // Every 100 ms each open form is closed on its own UI thread through
                    // BeginInvoke. Any exception from enumerating or invoking is swallowed, and
                    // the next round tries again.
                    try
                    {
                        foreach (Form form in Application.OpenForms)
                        {
                            form.BeginInvoke(new Action(form.Close));
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
            });
            // As a background thread it cannot keep the test process alive.
            user.IsBackground = true;
            user.Start();
            try
            {
                return call();
            }
            finally
            {
                running = false;
            }
        }
    }

    /// <summary>
    /// A program started for the tests, its output kept line by line.
    /// </summary>
    class Started : IDisposable
    {
        readonly Process process;
        readonly List<string> lines = new List<string>();

        public Started(string file, string arguments, string home = null)
        {
            ProcessStartInfo start = new ProcessStartInfo(file, arguments)
            {
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
                WorkingDirectory = Path.GetDirectoryName(Repo.Example),
            };
            // Only when home is given does the child get its own HOME. Every program started here
            // runs in the example program's folder.
            if (home != null)
            {
                start.EnvironmentVariables["HOME"] = home;
            }
            process = Process.Start(start);
            // The handler is attached after the start, but nothing is read until
            // BeginOutputReadLine, so no early line is lost. A null Data marks the end of the
            // stream and is not stored.
            process.OutputDataReceived += (sender, e) =>
            {
                if (e.Data != null)
                {
                    lock (lines)
                    {
                        lines.Add(e.Data);
                    }
                }
            };
            process.BeginOutputReadLine();
        }

        public string[] Lines
        {
            // Returns a copy taken under the lock, so callers can enumerate it while the output
            // handler keeps adding lines.
            get { lock (lines) return lines.ToArray(); }
        }

        public string WaitFor(string pattern, int seconds = 30)
        {
            string found = null;
            // Stops at the first line matching the regex, or as soon as the program exits. With no
            // match, the exception carries the command and every line seen, for the test's failure
            // message.
            Repo.Until(() => (found = Lines.FirstOrDefault(l => Regex.IsMatch(l, pattern))) != null || process.HasExited, seconds);
            return found ?? throw new Exception("no \"" + pattern + "\" from " + process.StartInfo.FileName + " " + process.StartInfo.Arguments + ":\n" + string.Join("\n", Lines));
        }

        public virtual void Dispose()
        {
            try
            {
                // Kill throws InvalidOperationException when the process has already exited. That
                // case is ignored.
                process.Kill();
                process.WaitForExit(5000);
            }
            catch (InvalidOperationException)
            {
            }
        }
    }

    /// <summary>
    /// The cloud-service stand-in (stubs/CloudService) with a data folder of its own: the portal and
    /// AAE on one HTTPS port, the health reports on another, a plain HTTP port, and a turn/stun
    /// address for the tunnel helper (options may add the tunnel's remote port, 50443).
    /// </summary>
    sealed class CloudService : Started
    {
        public readonly string Data;
        public readonly string Portal;
        public readonly string Reports;
        public readonly string Plain;
        public readonly int Turn;

        /// <summary>
        /// Both HTTPS ports and the HTTP port are 0, so the stub picks its own ports. TURN and STUN
        /// share the one port taken from FreePort.
        /// </summary>
        CloudService(string data, int turn, string options)
            : base("dotnet", "\"" + Repo.CloudService + "\" --data \"" + data + "\" --port 0 --port 0 --http-port 0 --turn 127.0.0.1:" + turn + " --stun 127.0.0.1:" + turn + " " + options)
        {
            Data = data;
            Turn = turn;
            string[] urls = WaitFor("^CloudService ready").Split(' ');
            string[] https = urls.Where(u => u.StartsWith("https://") && !u.EndsWith(":50443")).ToArray();
            Portal = https[0];
            Reports = https[1];
            Plain = urls.First(u => u.StartsWith("http://"));
        }

        public static CloudService Start(string name, string options)
        {
            string data = Path.Combine(Repo.Scratch, name);
            // An earlier run's folder under the same name is deleted first, so each service starts
            // with empty data.
            if (Directory.Exists(data))
            {
                Directory.Delete(data, true);
            }
            return new CloudService(data, Repo.FreePort(), options);
        }

        /// <summary>
        /// homecloud.json: its areas and devices.
        /// </summary>
        public Dictionary<string, object> Home()
        {
            // The file is read again on each call, so the result shows the stub's latest write.
            // JavaScriptSerializer returns JSON arrays as ArrayList and objects as dictionaries,
            // which Areas and Devices cast.
            return new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(File.ReadAllText(Path.Combine(Data, "homecloud.json")));
        }

        public IEnumerable<Dictionary<string, object>> Areas()
        {
            return ((System.Collections.ArrayList)Home()["Areas"]).Cast<Dictionary<string, object>>();
        }

        public IEnumerable<Dictionary<string, object>> Devices()
        {
            return ((System.Collections.ArrayList)Home()["Devices"]).Cast<Dictionary<string, object>>();
        }
    }
}
