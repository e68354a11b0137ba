/*
 * Restarts a drive-mapping program installed under Program Files. It ends the copies already
 * running, waits until the client profile allows a launch, and then starts the program elevated
 * with the user id, a second credential and a fixed mount tail. run checks the x86 install folder
 * first. KillLocalDriver can also be called on its own. Both methods block the calling thread with
 * sleeps.
 */
using System.Windows.Forms;
using System.Diagnostics;
using System.IO;
using System;
using System.ServiceProcess;
using SelriNex.Data;
using System.Threading;
namespace SelriNex.Utility
{
    public class LocalDriver
    {

        /// <summary>
        /// Returns false when neither executable exists or when anything throws, and true after the
        /// program has started. The wait loop only ends once cp.CanRunLocalDrive becomes true, so
        /// until then the caller blocks, sleeping one second and writing a log line on each pass.
        /// </summary>
        public static bool run(string uid, string upd, ClientProfile cp, Log log)
        {
            try
            {
                if (File.Exists("C:\\Program Files (x86)\\BRIVERIA\\LocalDrive\\LocalDrive.exe") ||
                              File.Exists("C:\\Program Files\\BRIVERIA\\LocalDrive\\LocalDrive.exe"))
                {
                    // Running copies are ended before the new launch, so only the newly started
                    // instance is left running.
                    KillLocalDriver(log);
                    if (File.Exists("C:\\Program Files (x86)\\BRIVERIA\\LocalDrive\\LocalDrive.exe"))
                    {

                        bool status = true;
                        while (status)
                        {
                            Process tmpprocess = new Process();
                            Thread.Sleep(1000);
                            log.WriteLog("Can not run localdrive");
                            if (cp.CanRunLocalDrive)
                            {
                                log.WriteLog("Can run localdrive 1");

                                // Windows major version 6 or higher gets the "runas" verb, which
                                // asks for elevation through UAC; the verb only works because
                                // UseShellExecute is true.
                                if (Environment.OSVersion.Version.Major >= 6)
                                    tmpprocess.StartInfo.Verb = "runas";
                                tmpprocess.StartInfo.UseShellExecute = true;
                                tmpprocess.StartInfo.FileName = "C:\\Program Files (x86)\\BRIVERIA\\LocalDrive\\LocalDrive.exe";
                                // Two spaces come before the fixed tail, which ends with the X:
                                // drive letter and a label.
                                tmpprocess.StartInfo.Arguments = uid + " " + upd + "  1 X: BRIVERIAHomeCloud";
                                tmpprocess.StartInfo.CreateNoWindow = false;
                                tmpprocess.StartInfo.WorkingDirectory = "C:\\Program Files (x86)\\BRIVERIA\\LocalDrive\\";
                                tmpprocess.Start();
                                // After the launch the thread blocks a further seven seconds
                                // before the method returns true.
                                Thread.Sleep(7000);
                                status = false;
                            }
                        }

                    }
                    else if (File.Exists("C:\\Program Files\\BRIVERIA\\LocalDrive\\LocalDrive.exe"))
                    {

                        bool status = true;
                        while (status)
                        {
                            Process tmpprocess = new Process();
                            Thread.Sleep(1000);
                            log.WriteLog("Can not run localdrive");
                            if (cp.CanRunLocalDrive)
                            {
                                log.WriteLog("Can run localdrive 1");

                                if (Environment.OSVersion.Version.Major >= 6)
                                    tmpprocess.StartInfo.Verb = "runas";
                                tmpprocess.StartInfo.UseShellExecute = true;
                                tmpprocess.StartInfo.FileName = "C:\\Program Files\\BRIVERIA\\LocalDrive\\LocalDrive.exe";
                                tmpprocess.StartInfo.Arguments = uid + " " + upd + "  1 X: BRIVERIAHomeCloud";
                                tmpprocess.StartInfo.CreateNoWindow = false;
                                tmpprocess.StartInfo.WorkingDirectory = "C:\\Program Files\\BRIVERIA\\LocalDrive\\";
                                tmpprocess.Start();
                                Thread.Sleep(7000);
                                status = false;
                            }
                        }
                    }

                }
                else
                    return false;
            }
            catch (System.Exception ex)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Kills processes found by name in two passes one second apart. The first exception, such
        /// as access denied or a process that has already exited, is logged and stops the remaining
        /// kills.
        /// </summary>
        public static void KillLocalDriver(Log log)
        {
            try
            {
                foreach (Process p in System.Diagnostics.Process.GetProcessesByName("LocalDrive"))
                {
                    p.Kill();
                }
                Thread.Sleep(1000);
                foreach (Process p in System.Diagnostics.Process.GetProcessesByName("LocalDrive.exe"))
                {
                    p.Kill();
                }

            }
            catch (Exception e)
            {
                log.WriteLog(e.ToString());
            }
        }


    }

}
