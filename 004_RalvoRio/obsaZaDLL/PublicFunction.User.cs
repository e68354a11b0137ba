using System;
using System.Collections;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Resources;
using Microsoft.Win32;
using Obsaza.Utility;

namespace obsaZaDLL
{
    /// <summary>
    /// The signed-in user of the product as the sync program keeps it in the registry (BASE =
    /// HKCU ...\OmniStore\&lt;product&gt;, USR = BASE\&lt;user&gt;, BS = USR\BackupSetting), its texts from
    /// WorkFolder\LANGUAGE\*.resx and its programs. Every value is read when asked, so what the sync
    /// program or the panel writes meanwhile is seen.
    /// </summary>
    public partial class PublicFunction
    {
        public enum debugType { ErrorMessage }

        public enum DashBoardShowFormType { uiLimtedShowForm }

        private static string pcId;
        private Hashtable wording;
        private string wordingFile;

        /// <summary>The helper of the product installed in workFolder, a new one on every call.</summary>
        public static PublicFunction GetNewPF(string key, string workFolder)
        {
            return new PublicFunction(workFolder);
        }

        public string USERID { get { return GetUserValue("", "USERID"); } }

        public string userPassword { get { return GetUserValue("", "USERPASSWORD"); } }

        public string RegkeyServiceGatewayURL { get { return GetUserValue("", "serviceGatewayURL"); } }

        /// <summary>The sync program got status 226 from the service: this computer is locked.</summary>
        public bool PC226 { get { return GetUserValue("", "PC226") == "1"; } }

        /// <summary>The panel keeps the id and password to sign in again by itself.</summary>
        public bool Rem_ID_PWD { get { return GetUserValue("", "Rem_ID_PWD") == "1"; } }

        public bool SyncOnly
        {
            get { return GetUserValue("", "SyncOnly") == "1"; }
            set { SetUserValue("", "SyncOnly", value ? "1" : "0"); }
        }

        /// <summary>The backup function is there unless the product runs in sync-only mode.</summary>
        public bool APP_Function_Backup_Enable { get { return !SyncOnly; } }

        /// <summary>The bubble message the panel shows, written where the sync program writes its own.</summary>
        public string PopNewPopWindows
        {
            get { return GetUserValue("", "NewPop"); }
            set
            {
                SetUserValue("", "NewPop", value);
                SetUserValue("\\NewWebStorage", "NewPop", value);
            }
        }

        /// <summary>Which page the panel shows when it opens next.</summary>
        public string MySyncFolderP_ShowState
        {
            get { return GetUserValue("", "MySyncFolderP_ShowState"); }
            set { SetUserValue("", "MySyncFolderP_ShowState", value); }
        }

        public bool PackageCanShare { get { return GetUserValue("", "PackageCanShare") != "0"; } }

        public DashBoardShowFormType DashBoardShowForm
        {
            get
            {
                DashBoardShowFormType form;
                Enum.TryParse(GetUserValue("", "DashBoardShowForm"), out form);
                return form;
            }
            set { SetUserValue("", "DashBoardShowForm", value.ToString()); }
        }

        /// <summary>
        /// The PC id the stored user id is encrypted with: the WMI disk PNPDeviceID, else the
        /// processor id, made 16 characters long; "" where WMI can't be read.
        /// </summary>
        public string GetPC_ID()
        {
            if (pcId == null)
            {
                try { pcId = SelriNex.Utility.WmiHandler.GetPcId(); }
                catch { pcId = ""; }
            }
            return pcId;
        }

        public string ObsazaAES_StringDecrypt(string cipherText, string key)
        {
            return new SimpleEncrypt().StringDecrypt(cipherText, key);
        }

        /// <summary>The signed-in user's id: USERID is "Encrypt:" + the id encrypted twice, the second time keyed by the PC id.</summary>
        internal string UserID() { return Decode(USERID); }

        internal string UserPassword() { return Decode(userPassword); }

        private string Decode(string stored)
        {
            try { return ObsazaAES_StringDecrypt(ObsazaAES_StringDecrypt(stored.Split(':')[1], GetPC_ID()), ""); }
            catch { return ""; }
        }

        /// <summary>
        /// The text for key from WorkFolder\LANGUAGE\&lt;UI language&gt;.resx, or from en-us.resx
        /// when there is no file for the language (as the sync program loads it). With
        /// fallBackToEnglish a key the language file lacks is taken from en-us.resx. "" when none has it.
        /// </summary>
        public string GetWording(string key, bool fallBackToEnglish)
        {
            string language = CultureInfo.CurrentUICulture.Name.ToLower(CultureInfo.InvariantCulture).Replace("_", "-");
            if (!File.Exists(LanguageFile(language))) language = "en-us";
            if (wordingFile != language)
            {
                wording = ReadResx(LanguageFile(language));
                wordingFile = language;
            }
            if (wording.ContainsKey(key)) return (string)wording[key];
            if (fallBackToEnglish && language != "en-us")
            {
                Hashtable english = ReadResx(LanguageFile("en-us"));
                if (english.ContainsKey(key)) return (string)english[key];
            }
            return "";
        }

        private string LanguageFile(string name)
        {
            return WorkFolder + "LANGUAGE\\" + name + ".resx";
        }

        /// <summary>The keys and values of a resx file, both trimmed; empty when it can't be read.</summary>
        private static Hashtable ReadResx(string file)
        {
            Hashtable texts = new Hashtable();
            try
            {
                using (ResXResourceReader reader = new ResXResourceReader(file))
                    foreach (DictionaryEntry entry in reader)
                        texts[((string)entry.Key).Trim()] = (entry.Value as string ?? "").Trim();
            }
            catch { }
            return texts;
        }

        /// <summary>The folder of the product's pictures.</summary>
        public string PicResxPath { get { return WorkFolder + "PIC\\"; } }

        public bool HomeCloud_IsHomeCloud { get { return File.Exists(LanguageFile("HomeCloud")); } }

        public bool IsPrivateClient { get { return HomeCloud_IsHomeCloud || File.Exists(LanguageFile("PrivateCloud")); } }

        private string PrivateSetting(string key)
        {
            Hashtable settings = ReadResx(LanguageFile(HomeCloud_IsHomeCloud ? "HomeCloud" : "PrivateCloud"));
            return settings.ContainsKey(key) ? (string)settings[key] : "";
        }

        public string GetPrivateClientBrand() { return PrivateSetting("Brand"); }

        public bool GetPrivateClientShareEnable() { return PrivateSetting("ShareEnable") == "YES"; }

        public bool GetPrivateClientShowGetOldVersion() { return !IsPrivateClient || PrivateSetting("ShowGetOldVersion") == "YES"; }

        public string PrivateClientNavigate_Url { get { return PrivateSetting("Navigate_Url"); } }

        /// <summary>
        /// The private service's web address, ending in "/": the gateway the user typed in (or the
        /// one the product ships) without its "sg/" part, over https as the sync program uses it.
        /// </summary>
        public string GetPrivateClientShareUrl()
        {
            string url = PrivateClientUserInputSG_Url != "" ? PrivateClientUserInputSG_Url : PrivateSetting("SG_URL");
            url = url.Trim().ToLower(CultureInfo.InvariantCulture);
            if (url.StartsWith("http://")) url = "https://" + url.Substring(7);
            else if (!url.StartsWith("https://")) url = "https://" + url;
            if (url.EndsWith("/sg/") || url.EndsWith("/sg")) url = url.Substring(0, url.LastIndexOf("/sg"));
            return url.EndsWith("/") ? url : url + "/";
        }

        /// <summary>The string the web pages sign a user in with: the service token of userID ("" = the signed-in user), or token when given.</summary>
        public string GetWebAuthenString(string userID, string token)
        {
            if (token != "") return token;
            try { return new SimpleEncrypt().StringDecrypt(GetValue(GetRealProductCurrentUserRegPath(BaseKey + "\\" + (userID != "" ? userID : UserID()) + "\\BackupSetting"), "Token")); }
            catch { return ""; }
        }

        public void debugLog(debugType type, string message)
        {
            Trace.WriteLine(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") + " [" + type + "] " + message);
        }

        /// <summary>The name of the product's sync program (HKLM ...\Product\SNAME), without ".exe".</summary>
        private string ServiceName()
        {
            return ProductValue("SNAME").ToLower(CultureInfo.InvariantCulture).Replace(".exe", "");
        }

        public void KillRunningAWSservice()
        {
            if (ServiceName() == "") return;
            foreach (Process p in Process.GetProcessesByName(ServiceName()))
            {
                try { p.Kill(); p.WaitForExit(10000); }
                catch { }
            }
        }

        /// <summary>Starts the sync program from the install folder; with onlyWhenStopped not while one runs.</summary>
        public void RunBackupService(bool onlyWhenStopped)
        {
            if (ServiceName() == "") return;
            if (onlyWhenStopped && Process.GetProcessesByName(ServiceName()).Length > 0) return;
            try
            {
                // The folder joined with the system's separator, and without its closing "\" as the working
                // folder: Mono takes "...\X.exe" for a file of the folder above and can't enter "...\".
                ProcessStartInfo info = new ProcessStartInfo(WorkFolder.TrimEnd('\\') + Path.DirectorySeparatorChar + ProductValue("SNAME"));
                info.WorkingDirectory = WorkFolder.TrimEnd('\\');
                info.UseShellExecute = false;
                Process.Start(info);
            }
            catch (Exception ex)
            {
                debugLog(debugType.ErrorMessage, "RunBackupService: " + ex.Message);
            }
        }

        /// <summary>A per-product value under HKLM ...\Product\&lt;subKey&gt; (WORKID, PNAME, PFNAME, SNAME).</summary>
        private string ProductValue(string subKey)
        {
            foreach (string view in new[] { ProductKey, "SOFTWARE\\Wow6432Node\\OBSAZA\\OmniStore\\Product" })
            {
                try
                {
                    using (RegistryKey key = Registry.LocalMachine.OpenSubKey(view + "\\" + subKey, false))
                        if (key != null && (string)key.GetValue(ProductName, "") != "") return (string)key.GetValue(ProductName, "");
                }
                catch { }
            }
            return "";
        }

        /// <summary>A value under BASE + sub ("" when missing).</summary>
        protected string GetUserValue(string sub, string name)
        {
            return GetValue(GetRealProductCurrentUserRegPath(BaseKey + sub), name);
        }

        protected void SetUserValue(string sub, string name, string value)
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(GetRealProductCurrentUserRegPath(BaseKey + sub)))
                key.SetValue(name, value);
        }

        private static string GetValue(string path, string name)
        {
            try
            {
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(path, false))
                    return key == null ? "" : Convert.ToString(key.GetValue(name, ""));
            }
            catch { return ""; }
        }
    }
}
