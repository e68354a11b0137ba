/*
 * Wraps the native AsWoWDLL.dll functions that look for, enable, disable and register an adapter,
 * and turns their return codes into bools. generUrl builds a registration URL, taking the host
 * from an optional test.ini next to the executable. RegisterWow passes a URL and a file path to
 * the native offload call. Only CheckWoWAdapterExist and InitWoW catch exceptions from the native
 * calls, such as a missing DLL; RegisterWow and EnableWoWAdapter let them propagate to the caller.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;
using System.IO;
using System.Windows.Forms;
using System.Management;


namespace SelriNex.Utility 
{
    public class WOW
    {
        /// <summary>
        /// These values must match the codes the native functions return; the wrappers below treat
        /// only WoW_OK as success.
        /// </summary>
        public enum BriveriaWoWReturnCode
        {
            WoW_OK = 0,
            WoW_FAIL = -1,
            BAD_PARAMETER = -2
        }

        [DllImport("AsWoWDLL.dll")]
        private static extern bool BriveriaWoWInit();

        [DllImport("AsWoWDLL.dll")]
        private static extern bool BriveriaWoWFindWoWAdapter();

        [DllImport("AsWoWDLL.dll")]
        private static extern BriveriaWoWReturnCode EnableBriveriaWoW();

        [DllImport("AsWoWDLL.dll")]
        private static extern BriveriaWoWReturnCode DisableBriveriaWoW();

        [DllImport("AsWoWDLL.dll", CharSet=CharSet.Unicode)]
        private static extern BriveriaWoWReturnCode BriveriaWoWOffloadToNIC(string URL,string filepath);

        [DllImport("kernel32", CharSet = CharSet.Unicode)]
        private static extern int GetPrivateProfileString(string section, string key, string def, System.Text.StringBuilder retVal, int size, string filePath);

        
        public static bool CheckWoWAdapterExist()
        {
            bool blnResult = false;

            try
            {
                // A missing DLL or entry point throws here and is reported as false, the same as
                // finding no adapter.
                blnResult = BriveriaWoWFindWoWAdapter();
            }
            catch (Exception ex)
            {
                blnResult = false;
            }

            return blnResult;
        }

        public static bool RegisterWow(string url, string filepath)
        {
            bool blnResult = false;
            BriveriaWoWReturnCode wowResult;

            // CharSet.Unicode marshals both strings as UTF-16; WoW_FAIL and BAD_PARAMETER both map
            // to false.
            wowResult = WOW.BriveriaWoWOffloadToNIC(url, filepath);
            if (wowResult == WOW.BriveriaWoWReturnCode.WoW_OK)
            {
                blnResult = true;
            }
            else
            {
                blnResult = false;
            }

            return blnResult;
        }
        
        public static bool InitWoW()
        {
            try
            {
                return BriveriaWoWInit();
            }
            catch (Exception ex)
            {
                // The error text is shown to the user in a message box before false is returned.
                MessageBox.Show(ex.Message);
                return false;
            }
        }

        /// <summary>
        /// The IDs are appended without URL encoding; for userid "u1" and deviceid "d1" the URL
        /// ends in registerdevice?userid=u1&amp;deviceguid=d1. If test.ini exists but has no IP key
        /// under WOW, the host part is empty.
        /// </summary>
        public static string generUrl(string userid, string deviceid)
        {
            string strRes = "";

            if (File.Exists(System.Windows.Forms.Application.StartupPath +"\\test.ini"))
            {
                //Configuration file exists.
                string iniPath = System.Windows.Forms.Application.StartupPath + "\\test.ini";
                
                strRes = "http://" + iniReadValue("WOW", "IP", iniPath) + "/wakeonwan/registerdevice?";
            }
            else
            {
                strRes = "http://203.0.113.10/wakeonwan/registerdevice?";
            }

            strRes = strRes + "userid=" + userid;
            strRes = strRes + "&deviceguid=" + deviceid;

            return strRes;
        }

        public static string iniReadValue(string Section, string Key, string inipath)
        {
            System.Text.StringBuilder temp = new System.Text.StringBuilder(255);
            // The buffer holds 255 characters, so longer values are cut short. A missing key or
            // file gives the "" default. The length that is returned goes unused, and the text is
            // read from the buffer instead.
            int i = GetPrivateProfileString(Section, Key, "", temp, 255, inipath);
            return temp.ToString();

        }

        /// <summary>
        /// isEnable true calls the native enable function and false calls the disable function; the
        /// result is true only when the call returns WoW_OK.
        /// </summary>
        public static bool EnableWoWAdapter(bool isEnable)
        {
            if (isEnable)
            {
                bool blnResult = false;

                if (WOW.EnableBriveriaWoW() == WOW.BriveriaWoWReturnCode.WoW_OK)
                {
                    blnResult = true;
                }
                else
                {
                    blnResult = false;
                }

                return blnResult;
            }
            else
            {
                bool blnResult = false;

                if (WOW.DisableBriveriaWoW() == WOW.BriveriaWoWReturnCode.WoW_OK)
                {
                    blnResult = true;
                }
                else
                {
                    blnResult = false;
                }

                return blnResult;

            }
        }

    }
}
