/*
 * Writes client and server config files for a tunnel helper into the natnl subfolder of the
 * application's local-data folder, and starts or stops the helper executables in the program's
 * natnl folder. GeneralConfig and GeneralServerConfig build each file from fixed options plus one
 * option line per "name;value" setting. runNat and runNatServer end any running instance, then
 * start a new one on a thread-pool thread that waits for it to exit, while the method itself
 * returns at once. The client and server setups differ in file names, log file, max-calls and upnp
 * values.
 */
using System;
using System.Threading;
using System.IO;
using System.Diagnostics;
using System.Windows.Forms;
using System.Collections.Generic;
namespace SelriNex.Utility
{
    public class asusnatnl
    {
        /// <summary>
        /// Creates the parent folder and then natnl if they are missing, and rewrites UAC.cfg from
        /// scratch. IO exceptions are not caught, so true only comes back when the write succeeded.
        /// </summary>
        public static bool SaveConfig(List<string> settings)
        {
            string strManifestFile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\asushomecloud\natnl\UAC.cfg";

            if (!Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\asushomecloud\"))
            {
                Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\asushomecloud\");
            }
            if (!Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\asushomecloud\natnl\"))
            {
                Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\asushomecloud\natnl\");
            }

            if (File.Exists(strManifestFile))
            {
                File.Delete(strManifestFile);
            }
            StreamWriter sw = File.CreateText(strManifestFile);

            sw.Write(GeneralConfig(settings));
            sw.Close();
            return true;
        }

        /// <summary>
        /// Works the same way as SaveConfig but writes UAS.cfg with the server option set.
        /// </summary>
        public static bool SaveServerConfig(List<string> settings)
        {
            string strManifestFile = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\asushomecloud\natnl\UAS.cfg";

            if (!Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\asushomecloud\"))
            {
                Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\asushomecloud\");
            }
            if (!Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\asushomecloud\natnl\"))
            {
                Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\asushomecloud\natnl\");
            }

            if (File.Exists(strManifestFile))
            {
                File.Delete(strManifestFile);
            }
            StreamWriter sw = File.CreateText(strManifestFile);
            sw.Write(GeneralServerConfig(settings));
            sw.Close();
            return true;
        }

        /// <summary>
        /// The first Kill that throws stops the loop, and the exception is dropped without notice.
        /// </summary>
        public static void KillNat()
        {
            try
            {

                foreach (Process p in System.Diagnostics.Process.GetProcessesByName("asusnatnl_test"))
                {
                    p.Kill();
                }

            }
            catch (Exception) { }
        }
        public static void KillNatServer()
        {
            try
            {
                foreach (Process p in System.Diagnostics.Process.GetProcessesByName("asusnatnls_test"))
                {
                    p.Kill();
                }
            }
            catch (Exception) { }
        }
        /// <summary>
        /// The kill is requested on the calling thread before the start is queued. The method
        /// returns true at once, and a failed start is swallowed on the worker thread, so the
        /// caller never learns of it.
        /// </summary>
        public static bool runNat(string arguments, bool CreateNoWindow)
        {
            Process myProcess = new Process();
            KillNat();

            // WaitForExit keeps one thread-pool thread busy for as long as the helper runs.
            ThreadPool.QueueUserWorkItem((object state) =>
            {
                // With UseShellExecute false, FileName is run directly and the CreateNoWindow
                // setting takes effect.
                myProcess.StartInfo.UseShellExecute = false;
                myProcess.StartInfo.FileName = System.Windows.Forms.Application.StartupPath + "\\natnl\\asusnatnl_test.exe";
                myProcess.StartInfo.Arguments = arguments;
                myProcess.StartInfo.CreateNoWindow = CreateNoWindow;
                myProcess.StartInfo.WorkingDirectory = System.Windows.Forms.Application.StartupPath + "\\natnl\\";
                try
                {
                    myProcess.Start();
                    myProcess.WaitForExit();
                }
                catch (Exception) { }
            });
            return true;
        }
        /// <summary>
        /// Follows the same kill-then-queue pattern as runNat, but for the server executable.
        /// </summary>
        public static bool runNatServer(string arguments, bool CreateNoWindow)
        {
            Process myProcess = new Process();
            KillNatServer();
            ThreadPool.QueueUserWorkItem((object state) =>
            {
                myProcess.StartInfo.UseShellExecute = false;
                myProcess.StartInfo.FileName = System.Windows.Forms.Application.StartupPath + "\\natnl\\asusnatnls_test.exe";
                myProcess.StartInfo.Arguments = arguments;
                myProcess.StartInfo.CreateNoWindow = CreateNoWindow;
                // Path.Combine: the working directory is not mapped like file paths are under Mono,
                // so a backslash here keeps the helper from starting there.
                myProcess.StartInfo.WorkingDirectory = Path.Combine(System.Windows.Forms.Application.StartupPath, "natnl");
                try
                {
                    myProcess.Start();
                    myProcess.WaitForExit();
                }
                catch (Exception) { }
            });
            return true;
        }
        /// <summary>
        /// data starts as null, and concatenating a string onto null gives that string, so the
        /// first line goes in cleanly. Each setting is split on ';' into an option name and a
        /// value; for example, "port;5000" becomes "--port 5000". A setting with no ';' throws
        /// IndexOutOfRangeException, and any parts after the second are ignored.
        /// </summary>
        public static string GeneralConfig(List<string> settings)
        {
            string data = null;
            // The fixed options are written before the caller's settings, so every settings line
            // follows them in the file.
            data = data + @"--log-level 4" + System.Environment.NewLine;
            data = data + @"--log-file " + Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\asushomecloud\natnl\natnlClient.log" + System.Environment.NewLine;

            data = data + "--max-calls 4" + System.Environment.NewLine;

            data = data + "--tunnel-timeout 30" + System.Environment.NewLine;

            // The trailing space after this flag is kept in the written line.
            data = data + "--disable-sdp-compress " + System.Environment.NewLine;

            data = data + "--use-stun" + System.Environment.NewLine;

            data = data + "--use-turn 2" + System.Environment.NewLine;

            data = data + "--use-upnp 0" + System.Environment.NewLine;

            foreach (var setting in settings)
            {
                data = data + "--" + setting.Split(';')[0] + " " + setting.Split(';')[1] + System.Environment.NewLine;
            }

            return data;
        }

        /// <summary>
        /// Same layout as GeneralConfig, with the server log file and max-calls 30 instead of 4.
        /// </summary>
        public static string GeneralServerConfig(List<string> settings)
        {
            string data = null;
            data = data + @"--log-level 4" + System.Environment.NewLine;
            data = data + @"--log-file " + Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\asushomecloud\natnl\natnlServer.log" + System.Environment.NewLine;

            data = data + "--max-calls 30" + System.Environment.NewLine;

            data = data + "--tunnel-timeout 30" + System.Environment.NewLine;

            data = data + "--disable-sdp-compress " + System.Environment.NewLine;

            data = data + "--use-stun" + System.Environment.NewLine;

            data = data + "--use-turn 2" + System.Environment.NewLine;

            // The server turns upnp on with 1, where the client config writes 0.
            data = data + "--use-upnp 1" + System.Environment.NewLine;

            foreach (var setting in settings)
            {
                data = data + "--" + setting.Split(';')[0] + " " + setting.Split(';')[1] + System.Environment.NewLine;
            }
            return data;
        }
    }//Class
}//Name
