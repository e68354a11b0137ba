/*
 * Static helpers that manage two Windows services and one config file. The check methods read a
 * service's status through ServiceController and turn any failure into false. The run and stop
 * methods queue an sc.exe or taskkill.exe call on the thread pool and return at once, so a caller
 * learns the outcome only by calling a check method later. CreateConfig writes or appends settings
 * text to the path held in the ClientProfile, filling in a default path when none is set, and
 * CreateConfigNewLine appends a line break to that same file.
 */
using System;
using System.IO;
using SelriNex.Data;
using System.Management;
using System.Windows.Forms;
using System.Threading;
using System.Diagnostics;
using System.ServiceProcess;
using Microsoft.Win32;

namespace SelriNex.Utility
{
    public class OMNISTORE
    {
        
        /// <summary>
        /// The folder name is appended straight onto drives with no separator, so drives must end
        /// in a backslash; for example D:\ gives a folder at the root of drive D.
        /// </summary>
        public static void CreateFolder(string drives)
        {
            string path = drives + "CloudData_DoNotDeleteOrChange\\";
            if (!Directory.Exists(path))
            {
                Directory.CreateDirectory(path);

                #region folder attributes
                // The hidden attribute is applied only when the folder is newly created; an
                // existing folder keeps whatever attributes it already has.
                DirectoryInfo folder = new DirectoryInfo(path);
                folder.Attributes = FileAttributes.Hidden;
                #endregion
            }
        }

        public static bool SetEnvironmentVariable(string EnvironmentVariableValue)
        {
            return true;
        }

        /// <summary>
        /// Check Apache is stopped
        /// </summary>
        /// <returns></returns>
        public static bool checkstopApache()
        {
            bool program_is_run = false;
            // Reading Status throws when the service is not installed or cannot be queried; the
            // catch maps that to false, so false means "not confirmed stopped" rather than
            // "running".
            try
            {
                ServiceController sc = new ServiceController("tomcat6");
                if (sc.Status == ServiceControllerStatus.Stopped)
                {
                    program_is_run = true;
                }
                else
                {
                    program_is_run = false;
                }
            }//try
            catch (Exception ex1)
            {
                program_is_run = false;
            }

            return program_is_run;
        }

        /// <summary>
        /// Check SQL is stopped
        /// </summary>
        /// <returns></returns>
        public static bool checkstopSQL()
        {

            bool program_is_run = false;
            try
            {
                // Same logic as checkstopApache, applied to the SQL Server instance service used
                // by checkrunSQL, runSQL and StopSQL.
                ServiceController sc = new ServiceController("MSSQL$ASUSHOMECLOUD");
                if (sc.Status == ServiceControllerStatus.Stopped)
                {
                    program_is_run = true;
                }
                else
                {
                    program_is_run = false;
                }
            }//try
            catch (Exception ex1)
            {
                program_is_run = false;
            }

            return program_is_run;
        }

        /// <summary>
        /// True only when the service reports Running; pending states such as StartPending, a
        /// missing service and any query error all give false, so checkstopApache and
        /// checkrunApache can both return false at once.
        /// </summary>
        public static bool checkrunApache()
        {

            bool program_is_run = false;
            try
            {
                ServiceController sc = new ServiceController("tomcat6");
                if (sc.Status == ServiceControllerStatus.Running)
                {
                    program_is_run = true;
                    return program_is_run;
                }
                else
                {
                    program_is_run = false;
                }
            }//try
            catch (Exception ex1)
            {
                program_is_run = false;
            }

            return program_is_run;
        }

        public static bool checkrunSQL()
        {

            bool program_is_run = false;
            try
            {
                ServiceController sc = new ServiceController("MSSQL$ASUSHOMECLOUD");
                if (sc.Status == ServiceControllerStatus.Running)
                {
                    program_is_run = true;
                }
                else
                {
                    program_is_run = false;
                }
            }//try
            catch (Exception ex1)
            {
                program_is_run = false;
            }//catch

            return program_is_run;
        }

        /// <summary>
        /// Run Apache Service
        /// </summary>
        /// <returns></returns>
        public static bool runApache()
        {
            Process myProcess = new Process();

            // sc.exe runs on a pool thread, so true is returned as soon as the work item is
            // queued, before the service has even been asked to start; it says nothing about
            // whether the start succeeded.
            ThreadPool.QueueUserWorkItem(new WaitCallback(x =>
            {
                myProcess.StartInfo.UseShellExecute = false;
                myProcess.StartInfo.FileName = "sc.exe";
                myProcess.StartInfo.Arguments = "start \"tomcat6\"";
                myProcess.StartInfo.CreateNoWindow = true;
                myProcess.Start();
                myProcess.WaitForExit();

            }), null);

            return true;
        }

        /// <summary>
        /// Run SQL Service
        /// </summary>
        /// <returns></returns>
        public static bool runSQL()
        {

            Process myProcess = new Process();

            // Same queued pattern as runApache; only a later checkrunSQL call shows whether the
            // service actually started.
            ThreadPool.QueueUserWorkItem(new WaitCallback(x =>
            {
                myProcess.StartInfo.UseShellExecute = false;
                myProcess.StartInfo.FileName = "sc.exe";
                myProcess.StartInfo.Arguments = "start \"MSSQL$ASUSHOMECLOUD\"";
                myProcess.StartInfo.CreateNoWindow = true;
                myProcess.Start();
                myProcess.WaitForExit();

            }), null);

            return true;
            

        }

        public static bool StopSQL()
        {
            Process myProcess = new Process();

            // sc stop only sends the stop request, so the service may still be StopPending when
            // checkstopSQL is called right after this returns.
            ThreadPool.QueueUserWorkItem(new WaitCallback(x =>
            {
                myProcess.StartInfo.UseShellExecute = false;
                myProcess.StartInfo.FileName = "sc.exe";
                myProcess.StartInfo.Arguments = "stop \"MSSQL$ASUSHOMECLOUD\"";
                myProcess.StartInfo.CreateNoWindow = true;
                myProcess.Start();
                myProcess.WaitForExit();
            }), null);
            return true;
        }

        public static bool StopApache()
        {
            Process myProcess = new Process();

            try
            {
                // Unlike StopSQL, this force-kills the process by image name with taskkill /F
                // instead of asking the service manager to stop it. The try covers only the
                // queuing; Start and WaitForExit run later on the pool thread, outside this catch.
                ThreadPool.QueueUserWorkItem(new WaitCallback(x =>
                {
                    myProcess.StartInfo.UseShellExecute = false;
                    myProcess.StartInfo.FileName = "taskkill.exe";
                    myProcess.StartInfo.Arguments = "/IM \"tomcat6.exe\" /F";
                    myProcess.StartInfo.CreateNoWindow = true;
                    myProcess.Start();
                    myProcess.WaitForExit();
                }
                ), null);
            }
            catch
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Create new config
        /// </summary>
        /// <param name="settings"></param>
        /// <param name="DeleteFile"></param>
        /// <param name="cp"></param>
        /// <returns></returns>
        public static bool CreateConfig(string settings, bool DeleteFile, ClientProfile cp)
        {
            // An empty path is replaced by a default and written back into cp, so the profile
            // keeps that path after this call and CreateConfigNewLine uses it too.
            if (string.IsNullOrEmpty(cp.OMNISTOREConfigFile))
            {
                cp.OMNISTOREConfigFile = @"C:\ProgramData\BRIVERIA\HomeCloud\HomeBox.cfg";
            }
            
            FileInfo fi = new FileInfo(cp.OMNISTOREConfigFile);

            string serversetting = cp.OMNISTOREConfigFile;

            // Missing parent directories are created first so that the StreamWriter below can
            // create the file.
            if (!Directory.Exists(fi.Directory.ToString()))
            {
                Directory.CreateDirectory(fi.Directory.ToString());
            }

            // With DeleteFile true the old file is removed, so the write below replaces the
            // content; with false the settings text is appended to what is already there.
            if (File.Exists(serversetting) && DeleteFile)
            {
                File.Delete(serversetting);
            }

            // Append mode creates the file when it does not exist yet.
            StreamWriter sw = new StreamWriter(serversetting, true);

            sw.Write(settings);

            sw.Close();
            sw = null;

            SetEnvironmentVariable(serversetting);

            return true;
        }


        /// <summary>
        /// Appends one Environment.NewLine to the config file. No default path is filled in here,
        /// so cp.OMNISTOREConfigFile must already be set, for example by an earlier CreateConfig
        /// call; a null or empty path makes the FileInfo constructor throw.
        /// </summary>
        public static bool CreateConfigNewLine(ClientProfile cp)
        {
            FileInfo fi = new FileInfo(cp.OMNISTOREConfigFile);

            string serversetting = cp.OMNISTOREConfigFile;

            if (!Directory.Exists(fi.Directory.ToString()))
            {
                Directory.CreateDirectory(fi.Directory.ToString());
            }

            StreamWriter sw = new StreamWriter(serversetting, true);

            sw.Write(Environment.NewLine);

            sw.Close();
            sw = null;

            return true;
        }
        
    }
}
