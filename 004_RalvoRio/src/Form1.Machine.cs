using System;
using System.Globalization;
using System.IO;
using Microsoft.Win32;

namespace RalvoRio
{
    public partial class Form1
    {
        // Log folder until Form1_Load names the product's own; the same default as BulkProcess and webUpload.
        private static string logpath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + Path.DirectorySeparatorChar + "WebStorage" + Path.DirectorySeparatorChar;
        // locker1 guards the rule lists while loadSyncRules, loadBackupRules and initBulkProcess
        // touch them; locker2 guards one initBulkProcess at a time.
        private static object locker1 = new object();
        private static object locker2 = new object();
        // Offline event count and change-sequence error shared by every BulkProcess this form creates.
        private Lorravel.OverBulkProcessData OBPD = new Lorravel.OverBulkProcessData();

        // The device identity is read the way AAA reads it for the sign-in request ("unknow" when WMI fails).
        private string GetManufacturer() { return Lorravel.AAA.GetManufacturer(); }
        private string GetMachineID() { return Lorravel.AAA.GetMachineID(); }
        private string GetUUID() { return Lorravel.AAA.GetUUID(); }
        private string GetProductName() { return Lorravel.AAA.GetProductName(); }
        private string GetMacAddress() { return Lorravel.AAA.GetMacAddress(); }

        /// <summary>The service id the requests go out under; sync and backup share the signed-in one.</summary>
        private string GetSID(bool isBackup)
        {
            return sequenceID;
        }

        /// <summary>
        /// Decodes a value the panel stored for this PC: "Encrypt:" followed by the text encrypted
        /// with the built-in key and then with the PC id. Returns "" when it does not decode.
        /// </summary>
        private string RegistryDecode(string key, string value)
        {
            try
            {
                if (string.IsNullOrEmpty(value)) return "";
                if (value.StartsWith("Encrypt:")) value = value.Substring("Encrypt:".Length);
                return enc.StringDecrypt(enc.StringDecrypt(value, key));
            }
            catch
            {
                return "";
            }
        }

        /// <summary>The last token the panel saved (LTINFO, stored like USERID); "" when there is none.</summary>
        private string GetLTINFO(string pcid)
        {
            try
            {
                RegistryKey RK8 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"));
                return RegistryDecode(pcid, (string)RK8.GetValue("LTINFO", ""));
            }
            catch
            {
                return "";
            }
        }

        private void clearLTINFO()
        {
            try
            {
                RegistryKey RK8 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                RK8.SetValue("LTINFO", "");
                RK8.Close();
            }
            catch
            {
                debugLog("ERROR", "clearLTINFO: Unexpected Registry key error.");
            }
        }

        /// <summary>The user's UI language as "en_US"; "en_US" when the system names none.</summary>
        private string LanguageSetCheck()
        {
            string name = CultureInfo.CurrentUICulture.Name;
            if (string.IsNullOrEmpty(name)) return "en_US";
            return name.Replace("-", "_");
        }

        /// <summary>
        /// Records a file the watcher refuses into the problem list: a backup item, or one of the
        /// main sync folder or of a special folder. Outside those folders the file is also hidden.
        /// </summary>
        private void updateProblemFileList(string fullPath, string status, bool runSystemAttSetHidden)
        {
            int problemFileType = 3;
            if (!runSystemAttSetHidden)
                problemFileType = fullPath.ToLower(CultureInfo.CurrentCulture).StartsWith(mainSyncFolderPath.ToLower(CultureInfo.CurrentCulture)) ? 1 : 2;
            syncProcess1.updateProblemFileList(fullPath, status, problemFileType);
            try
            {
                if (runSystemAttSetHidden)
                    File.SetAttributes(fullPath, File.GetAttributes(fullPath) | FileAttributes.Hidden);
            }
            catch (Exception ex)
            {
                debugLog("ERROR", "updateProblemFileList set hidden error:" + ex.Message);
            }
        }
    }
}
