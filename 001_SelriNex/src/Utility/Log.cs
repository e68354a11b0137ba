/*
 * Writes timestamped lines to a named file in the application's local-data folder. The constructor
 * creates that folder and deletes any old file of the same name, so each instance starts with an
 * empty log. Each write opens the file, appends one line and closes it, so the file is not held
 * open between calls. Errors are swallowed throughout.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.ServiceProcess;

namespace SelriNex.Utility
{
    public class Log
    {
        public string logfilename = null;

        public Log(string logfilename)
        {
            try
            {
                this.logfilename = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\asushomecloud\\" + logfilename;
                if (!Directory.Exists(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\asushomecloud\\"))
                {
                    Directory.CreateDirectory(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\asushomecloud\\");

                }

                // Creating a second Log with the same file name wipes the lines the first one
                // wrote.
                if (File.Exists(this.logfilename))
                {
                    File.Delete(this.logfilename);
                }
            }
            catch (Exception ex)
            {

            }
           
        }
        /// <summary>
        /// These writers are static and so shared by every instance; each write call replaces the
        /// one stored there.
        /// </summary>
        public static StreamWriter sw;
        public static StreamWriter swcsv;
        ~Log()
        {
           if(sw!=null)
            sw.Close();
            if (swcsv != null)
                swcsv.Close();
        }

        public void WriteLog(string message)
        {
            try
            {
                // DateTime.Now.ToString() uses the current culture's format, so the timestamp
                // layout depends on machine settings.
                sw = System.IO.File.AppendText(logfilename);
                sw.WriteLine(System.DateTime.Now.ToString() + " : " + message);
                sw.Close();
            }
            catch (Exception ex)
            {
            }
        }
        /// <summary>
        /// Writes to the same file as WriteLog, using a culture-fixed timestamp with hundredths of
        /// a second, followed by the name and state, all separated by commas.
        /// </summary>
        public void WriteLogCSV(string messageName, string states)
        {
            try
            {
                swcsv = System.IO.File.AppendText(logfilename);
                swcsv.WriteLine(System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.ff") + "," + messageName + "," + states);
                swcsv.Close();
            }
            catch (Exception ex)
            {
            }
        }
    }

}
