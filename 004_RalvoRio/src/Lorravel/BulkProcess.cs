/*
 * Sets up the per-user state for a client that exchanges XML posts with a server and keeps local
 * folders for it. The constructor first works out which installed product this executable belongs
 * to from the machine registry. Every per-user registry path and every local temp, trunk and
 * mirror folder is then derived from that product. After that, the constructor configures log4net
 * and starts a one-second timer that sends queued folder deletes to the server. Per-user settings
 * go through Reg_GetCurrentUser, after GetRealProductCurrentUserRegPath has rewritten the path for
 * the product. getMySyncFolderID shows the request pattern: build an XML body, post it, then
 * branch on the status code in the reply.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;
using System.IO;
using Microsoft.Win32;
using System.Timers;
using System.Windows.Forms;
using System.Security.Cryptography;
using log4net;
using System.Threading;
using Obsaza.Utility;
using System.Net.NetworkInformation;
using System.Runtime.InteropServices;

namespace RalvoRio.Lorravel
{
    partial class BulkProcess
    {
        // Log.
        private static ILog log_net_AWS = null;
        /// <summary>
        /// All three loggers are static, so every instance shares them, and each new instance's
        /// constructor assigns them again.
        /// </summary>
        private static ILog log_net_Sync_A = null;
        private static ILog log_net_Backup_A = null;

        // Define const variable
        public int MaxReplaceKeyLength = 150;
        public int ReplaceKeyPreFixLength = 100;
        public int MaxConnRetryCount = 3;
        private bool multi_retry = true;
        public bool PrivateCollaborationEnable = true;
        public bool PrivateOpenIDLogin = false;

        // Server and device info
        public ServerURL SURL1;
        public string ComputerSeq;
        public string encryptedUserID;
        public string BackupFolderName;
        public string strError200MSG;
        private OverBulkProcessData OBPD;
        private Hashtable SelectiveSyncRule;
        private Hashtable SelectiveTeamRule;
        private object currentLocker;

        // shell32 API
        [DllImport("shell32.dll", EntryPoint = "SHChangeNotify")]
        public static extern void SHChangeNotify(HChangeNotifyEventID eventID, HChangeNotifyFlags flags, [MarshalAs(UnmanagedType.LPWStr)] string dwItem1, IntPtr item2); 

        // Define README info
        FileInfo fnormal;
        FileInfo backup;
        FileInfo sync;
        internal Hashtable languageString;

        // Config Log
        LOGCONFIG config1 = LOGCONFIG.normal;

        // HomeCloud panel check
        public bool HomeCloud_isHomeCloud = false;
        /// <summary>
        /// True only when the per-user value HCLA holds the string "1". A missing value reads as
        /// null and gives false. A value stored as a non-string type, or a null key from
        /// Reg_GetCurrentUser, throws inside the try and also gives false. Because
        /// Reg_GetCurrentUser creates missing keys, this check can leave an empty key behind.
        /// </summary>
        public bool HomeCloud_isLocalAccess()
        {
            try
            {
                RegistryKey regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"));
                if ((string)regkey.GetValue("HCLA") == "1")
                    return true;
                else
                    return false;
            }
            catch
            {
                return false;
            }
        }

        // workID/ProductName. Multi thick client supplied. 
        public string strWorkID = "";                     //workID from registry.
        /// <summary>
        /// GetWorkIDInfo fills these from per-product values under the machine Product key. They
        /// stay empty when no installed product's path matches the startup folder.
        /// </summary>
        public string strProductFullName = "";            //Product full path
        public string strPanelAPFileName = "";            //Data for panel download link
        public string strProductName = "";                //product short name. For OK to use future.

        // Trigger info
        public string triggerfullPath = "";
        public string triggerParentFolderID = "";
        public bool triggerBackupStatus = false;

        //Get Product short name, workID.
        private string ProductFullName()
        {
            // Returns a fixed default folder name while strProductFullName is empty, which is the
            // case before GetWorkIDInfo runs or when it found no product. The constructor uses the
            // result as the folder name under AppData.
            if (strProductFullName == "")
                return "WebStorage";
            else
                return strProductFullName;
        }

        //Get Product real reg path.
        private string GetRealProductCurrentUserRegPath(string RegPath)
        {
            // Registry key names are case-insensitive on Windows, so the lower-cased result below
            // opens the same key as the mixed-case input.
            string StartRegPath = RegPath;
            string RootRegPath = "software\\obsaza\\omnistore";

            // With no product name the path is returned as it was given, so single-product
            // installs keep reading the LorraVel key.
            if (strProductName.Length != 0)
            {
                // The path is lower-cased with the invariant culture before matching. Only the
                // LorraVel segment, or the bare omnistore root, is rewritten to the product name.
                // For example, with product "abc", "Software\OBSAZA\OmniStore\LorraVel" becomes
                // "software\obsaza\omnistore\abc". A path that already holds the product segment
                // is returned with its case unchanged.
                if (RegPath.ToLower(System.Globalization.CultureInfo.InvariantCulture).IndexOf(RootRegPath + "\\" + strProductName) >= 0)
                    StartRegPath = RegPath;
                else if (RegPath.ToLower(System.Globalization.CultureInfo.InvariantCulture).IndexOf(RootRegPath + "\\lorravel") >= 0)
                    StartRegPath = RegPath.ToLower(System.Globalization.CultureInfo.InvariantCulture).Replace(RootRegPath + "\\lorravel", RootRegPath + "\\" + strProductName);
                else
                    StartRegPath = RegPath.ToLower(System.Globalization.CultureInfo.InvariantCulture).Replace(RootRegPath, RootRegPath + "\\" + strProductName);
            }

            return StartRegPath;
        }

        //Get the workID from registry and the setup path
        private void GetWorkIDInfo()
        {
            // Matches this executable's folder against the install paths stored as values under
            // the machine Product key. On a match it loads the work ID, panel file name and full
            // product name for that product. Every registry read is wrapped, so a missing key or
            // value only leaves the fields empty.
            string[] ProductInString = null;
            string strStartPath = Application.StartupPath;

            //If can not get the reg information, use the service path to route it.
            if (strStartPath.Trim().Length > 0)
            {
                // OpenSubKey returns null for a missing key, so GetValueNames throws and the empty
                // catch leaves the array null. A null array triggers the Wow6432Node lookup below.
                try { ProductInString = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\OBSAZA\OmniStore\Product", false).GetValueNames(); }
                catch { }

                if (ProductInString == null)
                {
                    try { ProductInString = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Wow6432Node\OBSAZA\OmniStore\Product", false).GetValueNames(); }
                    catch { }
                }

                // A key that exists but has no values gives an empty array rather than null, and
                // that case also retries the Wow6432Node view.
                if (ProductInString != null && ProductInString.Length == 0)
                {
                    try { ProductInString = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Wow6432Node\OBSAZA\OmniStore\Product", false).GetValueNames(); }
                    catch { }
                }

                //Route install thick client.
                if (ProductInString != null)
                {
                    if (ProductInString.Length > 0)
                    {
                        string strMyStartPath = "";
                        // The startup path and each registered path are both lower-cased with the
                        // current culture and given a trailing backslash. For example, a startup
                        // folder "C:\Prog\App" matches a stored "C:\Prog\App\".
                        strMyStartPath = strStartPath.ToLower(System.Globalization.CultureInfo.CurrentCulture);
                        if (!strMyStartPath.EndsWith(@"\"))
                            strMyStartPath += @"\";

                        foreach (string strKeyName in ProductInString)
                        {
                            try
                            {
                                string strRegPath = "";
                                // Each value name is a product key and its data is that product's
                                // install folder. The plain path is read first, and an empty or
                                // missing value falls back to the Wow6432Node copy.
                                try { strRegPath = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\OBSAZA\OmniStore\Product").GetValue(strKeyName, "").ToString().ToLower(System.Globalization.CultureInfo.CurrentCulture); }
                                catch { }

                                if (strRegPath.Trim().Length == 0)
                                {
                                    try { strRegPath = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Wow6432Node\OBSAZA\OmniStore\Product").GetValue(strKeyName, "").ToString().ToLower(System.Globalization.CultureInfo.CurrentCulture); }
                                    catch { }
                                }

                                if (!strRegPath.EndsWith(@"\"))
                                    strRegPath += @"\";

                                // The product is the registry value whose install path equals this
                                // program's startup folder. If several match, the last one in the
                                // loop wins. If none match, strProductName stays empty and the
                                // LorraVel defaults are used.
                                if (strRegPath == strMyStartPath)
                                    strProductName = strKeyName;
                            }
                            catch { }
                        }
                    }
                }

                //Get right workID.
                if (strProductName.Trim().Length > 0)
                {
                    // Each attribute lives in its own subkey (WORKID, PNAME, PFNAME), with one
                    // value per product name. A missing value reads as an empty string. A missing
                    // subkey throws and skips the rest of this block.
                    try
                    {
                        //Get product short name, workID.
                        strWorkID = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\OBSAZA\OmniStore\Product" + "\\" + "WORKID").GetValue(strProductName, "").ToString();
                        strPanelAPFileName = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\OBSAZA\OmniStore\Product" + "\\" + "PNAME").GetValue(strProductName, "").ToString();
                        strProductFullName = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\OBSAZA\OmniStore\Product" + "\\" + "PFNAME").GetValue(strProductName, "").ToString();
                    }
                    catch { }

                    try
                    {
                        // Only an empty work ID triggers the Wow6432Node read. In that case all
                        // three fields are overwritten from that view, including any panel or full
                        // name already found above.
                        if (strWorkID == "")
                        {
                            strWorkID = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Wow6432Node\OBSAZA\OmniStore\Product" + "\\" + "WORKID").GetValue(strProductName, "").ToString();
                            strPanelAPFileName = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Wow6432Node\OBSAZA\OmniStore\Product" + "\\" + "PNAME").GetValue(strProductName, "").ToString();
                            strProductFullName = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Wow6432Node\OBSAZA\OmniStore\Product" + "\\" + "PFNAME").GetValue(strProductName, "").ToString();
                        }
                    }
                    catch { }
                }
            }
        }

        // logged in user
        private string getCurrentUser()
        {
            // Returns the CurrentUser value of the product key. It returns an empty string when
            // the value is absent or when any step throws, for example on a null key.
            try
            {
                RegistryKey regkey;

                string currentUser = "";
                regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"));
                currentUser = (string)regkey.GetValue("CurrentUser");

                if (currentUser == null) currentUser = "";

                regkey.Close();
                regkey = null;
                return currentUser;
            }
            catch
            {
                return "";
            }
        }

        // Business 
        private bool Business_IsBusinessAccount = false;

        public string Business_BusinessFolderPath = "";

        /// <summary>
        /// Computes the business folder once and caches it in inMainLocalBusinessFolderPath, and
        /// later calls return the cache. The default is a Project Space folder under userID, on the
        /// drive that holds AppData. MyBusinessFolderPath in the current user's
        /// BackupSetting\Business key replaces the default when it is set. The folder is created if
        /// missing. If anything throws, the cache stays empty, that empty value is returned, and
        /// the next call tries again.
        /// </summary>
        private string mainLocalBusinessFolderPath()
        {
            if (inMainLocalBusinessFolderPath == "" || inMainLocalBusinessFolderPath == null)
            {
                try
                {
                    // decide the local folder.
                    String localPath = "";

                    //Personal Folder
                    String personal_path = "";

                    //Business Folder
                    String business_path = "";

                    // Default Personal folder path in drive c.
                    personal_path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData).Substring(0, 1) + @":\Briveria WebStorage";
                    localPath = personal_path + @"\" + userID + @"\Project Space\";

                    // Without a logged-in user name the per-user key path cannot be built, so the
                    // default path stays in place.
                    if (getCurrentUser() != "")
                    {
                        string currentUser = getCurrentUser();

                        //Business
                        string Business_BusinessFolderpath = @"Software\OBSAZA\OmniStore\LorraVel" + @"\" + currentUser + @"\BackupSetting\Business";
                        RegistryKey regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(Business_BusinessFolderpath));
                        business_path = (string)regkey.GetValue("MyBusinessFolderPath");
                        // One trailing backslash is removed here and added back below, so
                        // "D:\Biz\" and "D:\Biz" both end up as "D:\Biz\".
                        if (business_path != null)
                            if (business_path.EndsWith(@"\"))
                                business_path = business_path.Substring(0, business_path.Length - 1);
                        regkey = null;
                    }

                    if (business_path != null && business_path != "")
                    {
                        localPath = business_path;
                        if (!localPath.EndsWith(@"\")) localPath += @"\";
                    }

                    if (!Directory.Exists(localPath))
                        Directory.CreateDirectory(localPath);
                    inMainLocalBusinessFolderPath = localPath;
                }
                catch { }
            }
            return inMainLocalBusinessFolderPath;
        }

        /// <summary>
        /// Uses the same caching, override and creation scheme as the business folder. Here the
        /// default is a TeamFolder folder under userID, and the override is MyTeamFolderPath read
        /// from the BackupSetting key itself.
        /// </summary>
        private string mainLocalTeamFolderPath()
        {
            if (inMainLocalTeamFolderPath == "" || inMainLocalTeamFolderPath == null)
            {
                try
                {
                    // decide the local folder.
                    String localPath = "";
                    String personal_path = "";

                    // Default Personal folder path in drive c.
                    localPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData).Substring(0, 1) + @":\Briveria WebStorage" + @"\" + userID + @"\TeamFolder\";

                    if (getCurrentUser() != "")
                    {
                        string currentUser = getCurrentUser();
                        string backupFolderpath = @"Software\OBSAZA\OmniStore\LorraVel" + @"\" + currentUser + @"\BackupSetting";
                        RegistryKey regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(backupFolderpath));
                        personal_path = (string)regkey.GetValue("MyTeamFolderPath");
                        if (personal_path != null)
                            if (personal_path.EndsWith(@"\"))
                                personal_path = personal_path.Substring(0, personal_path.Length - 1);
                        regkey = null;
                    }

                    if (personal_path != null && personal_path != "")
                    {
                        localPath = personal_path;
                        if (!localPath.EndsWith(@"\")) localPath += @"\";
                    }

                    if (!Directory.Exists(localPath))
                        Directory.CreateDirectory(localPath);
                    inMainLocalTeamFolderPath = localPath;
                }
                catch { }
            }
            return inMainLocalTeamFolderPath;
        }

        //Collaboration
        private string mainLocalCollaborationPath()
        {
            // Uses the same lazy scheme again, with a CollaborationFolder default and the
            // MyCollaborationPath override from the BackupSetting key.
            if (inMainLocalCollaborationPath == "" || inMainLocalCollaborationPath == null)
            {
                try
                {
                    // decide the local folder.
                    String localPath = "";
                    String personal_path = "";

                    // Default Personal folder path in drive c.
                    localPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData).Substring(0, 1) + @":\Briveria WebStorage" + @"\" + userID + @"\CollaborationFolder\";

                    if (getCurrentUser() != "")
                    {
                        string currentUser = getCurrentUser();
                        string backupFolderpath = @"Software\OBSAZA\OmniStore\LorraVel" + @"\" + currentUser + @"\BackupSetting";
                        RegistryKey regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(backupFolderpath));
                        personal_path = (string)regkey.GetValue("MyCollaborationPath");
                        if (personal_path != null)
                            if (personal_path.EndsWith(@"\"))
                                personal_path = personal_path.Substring(0, personal_path.Length - 1);
                        regkey = null;
                    }

                    if (personal_path != null && personal_path != "")
                    {
                        localPath = personal_path;
                        if (!localPath.EndsWith(@"\")) localPath += @"\";
                    }

                    // When PrivateCollaborationEnable is false the folder is not created, but the
                    // path is still cached and returned. Callers can therefore receive a path that
                    // does not exist on disk.
                    if (!Directory.Exists(localPath))
                        if (PrivateCollaborationEnable)
                            Directory.CreateDirectory(localPath);
                    inMainLocalCollaborationPath = localPath;
                }
                catch { }
            }
            return inMainLocalCollaborationPath;
        }

        #region define variable and Const
        // Define paths
        private string trunkFolderPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + @"\WebStorage\UNIQUE";
        /// <summary>
        /// The drive letter of the AppData folder plus a fixed root. Both this and trunkFolderPath
        /// are only initial values; the constructor replaces them with product-specific paths.
        /// </summary>
        private string mirrorFolderPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData).Substring(0, 1) + @":\aws";

        // Define DateTime vairable.
        private DateTime unix_start_time = new DateTime(1970, 1, 1);

        // Define Log variable
        public string logit = "";
        public string logPath = "";

        // Define Server vairable
        public string versionString = "";
        public string serviceGatewayURL = "";
        public string servicePortalURL = "";
        public string fileRelayURL = "";

        // Authentication info
        public string userID = "";
        public string userPassword = "";
        public string userLanguage = "";
        public string userEmail = "";
        public string encryptedAPI = "1";  //if ESP enable
        public string tokenString = "";
        public string etagString = "";
        public string packageDisplay = "";
        public string maxfilesize = "";
        // Proxy Server info
        public string proxyIP = "";
        public string proxyPort = "";
        public string proxyID = "";
        public string proxyPassword = "";
        public string proxyDomain = "";
        public string enableProxy = "0";

        // Define Config parameters
        public string sequenceID = "10001";
        public string stringProgKey = "";
        public string lastChangeSeq = "";
        string currentChangeSeq = "";

        string mainSyncFolderID = "";
        public string mainSyncFolderPath = "";
        /// <summary>
        /// These are the caches for the three mainLocal*Path methods. An empty or null value makes
        /// the next call to that method recompute it.
        /// </summary>
        public string inMainLocalCollaborationPath = "";
        public string inMainLocalTeamFolderPath = "";
        public string inMainLocalBusinessFolderPath = "";
        public string strEventType = "";
        public string strErrMsg242 = "";
        public string strNotExist = "";

        public LastCommandOP inlastCommand = new LastCommandOP();

        // Device info
        public string eth0MACAddress = "";
        public string stringUUID = "";
        public string stringManufacturer = "";
        public string stringProductName = "";
        public string stringSystemSerialNumber = "";
        public string strOS = "";

        public string downloadTempPath = "";
        public string uploadTempPath = "";

        // Package quota
        int realTrunkSize = 256;
        public int packageQuota = 0;
        public int usedQuota = 0;

        // Onlining check
        public bool uploadingFlag = false;

        // Special Folder variable (under the folders except trunk folder as root)
        public string mainSyncFolder = "";      // Trunk Folder
        /// <summary>
        /// Each of these arrays is allocated with exactly 100 slots per instance, and
        /// specialFolderListCount starts at zero.
        /// </summary>
        public string[] specialFolderLastChangeSeq = new string[100];
        public string[] specialFolderIDList = new string[100];
        public string[] specialFolderDisplayList = new string[100];
        public string[] specialFolderUserIDList = new string[100];
        public string[] specialFolderLocalPathList = new string[100];
        public string[] specialFolderPrivilegeList = new string[100];
        public string[] specialFolderExtList = new string[100];
        public Int64[] specialFolderFileSizeLimitList = new Int64[100];
        public string[] specialFolderUnSyncList = new string[100];
        public int specialFolderListCount = 0;

        // Customer Create Backup Folder - configuration and variable
        public string[] backupFolderLastChangeSeq = new string[100];
        /// <summary>
        /// The backup folder lists and the exclude lists below are likewise fixed at 100 slots
        /// each, with counts starting at zero.
        /// </summary>
        public string[] backupFolderIDList = new string[100];
        public string[] backupFolderDisplayList = new string[100];
        public string[] backupFolderLocalPathList = new string[100];
        public int backupFolderListCount = 0;

        // Customer Create Backup Exclusive Folder - configuration and variable
        public string[] backupExcludeFolderLastChangeSeq = new string[100];
        public string[] backupExcludeFolderIDList = new string[100];
        public string[] backupExcludeFolderDisplayList = new string[100];
        public string[] backupExcludeFolderLocalPathList = new string[100];
        public int backupExcludeFolderListCount = 0;
        public string TeamFolderID = "";

        // Right Click Backup Item
        public bool isBackupNowItem = false;

        // Error Code Control.
        public string lasterror = "";

        bool dropDeleteProcess = false;   //drop all delete event.
        public bool dropTriggerProcess = false;
        public bool syncFromServerinProcess = false;
        public bool dropSyncFromServer = false;
        int triggerMainSyncUploadFileCount = 0;
        int triggerBackupUploadFileCount = 0;
        public int scanMainSyncUploadFileCount = 0;
        public int scanMainSyncDownloadFileCount = 0;
        public string MSG1 = "", MSG2 = "", MSG3 = "", MSG4 = "", MSG5 = "", MSG6 = "";
        public string MSG_Normal_CurrentPackage = "";
        public string MSG_Normal_CurrentPackage1 = "";
        public string MSG_Normal_CurrentPackage2 = "";

        // Save Delete event path and time.
        Hashtable tempDeleteEventPath = new Hashtable();
        /// <summary>
        /// delCheckTimer_Tick reads tempDeleteEventPath as path to DateTime ticks (a long), and
        /// this table as path to folder ID string. An entry is handled once its age reaches twice
        /// deleteEventWaitMSec.
        /// </summary>
        Hashtable tempDeletePathID = new Hashtable();
        /// <summary>
        /// With 500 here, a queued delete must be at least 1000 ms old before delCheckTimer_Tick
        /// acts on it.
        /// </summary>
        int deleteEventWaitMSec = 500;

        public CultureInfo MirrorReplaceKeyDeCulture = CultureInfo.CurrentCulture;

        // random Guid string.
        string ProcessGuid = System.Guid.NewGuid().ToString();

        //Add GZIP ability.
        bool UseGZIP = true;

        // PC folder configuration and variable
        public string PCFolderID = "";
        
        // Get Extension setting values.
        public bool UploadableFileExtension_ON = false;
        public string UploadableFileExtension_WhiteList = "";
        public string UploadableFileExtension_BlackList = "";

        //Show all log on log4.net
        bool ShowAllLog = false;

        //Using post Timer.
        System.Timers.Timer postTimer;

        //Delete Check Timer.
        System.Timers.Timer delCheckTimer;

        //Now downloading file.
        public string downloadFile_now = "";

        //Define lostFile List for download lost file trigger from getfilelist trace.
        public List<string> lostFileList;

        //SyncFromServer May Locking data base data my fail. so if Locking, delay to do it next time.
        bool syncFromServer_Locking = false;

        // For encrypt webservice.
        SimpleEncrypt enc;

        // Current server move / local delete path and time.
        internal string nowServerMovePath = "";
        internal DateTime nowServerMovePathTime = DateTime.Now;
        internal string nowLocalDeletePath = "";
        internal DateTime nowLocalDeleteTime = DateTime.Now;
        #endregion


        #region Public function

        //Init function
        public BulkProcess(ref OverBulkProcessData OverBPData, ref ServerURL inSERUL)
        {
            // The order matters here. GetWorkIDInfo must run first, because ProductFullName,
            // GetRealProductCurrentUserRegPath and the mirror path all read the product name and
            // work ID it sets. Any exception while building the paths leaves the field
            // initializers in place.
            SURL1 = inSERUL;
            OBPD = OverBPData;
            try
            {
                GetWorkIDInfo();

                logpath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + System.IO.Path.DirectorySeparatorChar + ProductFullName() + System.IO.Path.DirectorySeparatorChar;

                // Get absolute UPLOAD/DOWNLOAD/UNIQUE path.
                downloadTempPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\" + ProductFullName() + @"\TempDownload";
                uploadTempPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\" + ProductFullName() + @"\TempUpload";
                trunkFolderPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\" + ProductFullName() + @"\UNIQUE";
                // Example: with AppData on drive D and work ID "w7", the mirror folder is
                // D:\aws\w7. With no work ID found it is D:\aws\.
                mirrorFolderPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData).Substring(0, 1) + @":\aws\" + strWorkID;
            }
            catch { }
            try
            {
                // CreateDirectory does nothing for an existing folder and creates missing parents.
                // A failure is only logged, and construction continues with the paths as they are.
                Directory.CreateDirectory(downloadTempPath);
                Directory.CreateDirectory(uploadTempPath);
                Directory.CreateDirectory(trunkFolderPath);
                Directory.CreateDirectory(mirrorFolderPath);
            }
            catch
            {
                debugLog("ERROR", "Directory creation error.");
                debugLog("ERROR", "Download Path: " + downloadTempPath);
                debugLog("ERROR", "Upload Path: " + uploadTempPath);
                debugLog("ERROR", "TrunkFolder Path: " + trunkFolderPath);
            }

            enc = new SimpleEncrypt();

            //Setup Log
            GlobalContext.Properties["LogPath"] = logpath + "Logs";
            // LogPath is set just before Configure, so appenders built from awsservice.config in
            // the startup folder can use it when they are created.
            log4net.Config.XmlConfigurator.Configure(new FileInfo(Application.StartupPath + System.IO.Path.DirectorySeparatorChar + "awsservice.config"));
            log_net_AWS = log4net.LogManager.GetLogger("AwsService");
            log_net_Sync_A = log4net.LogManager.GetLogger("Synclog");
            log_net_Backup_A = log4net.LogManager.GetLogger("BackupLog");

            // set post Timer interval.
            postTimer = new System.Timers.Timer();
            // postTimer is wired up and given a one-second interval, but this constructor does not
            // start it.
            postTimer.Elapsed += new ElapsedEventHandler(postTimer_Tick);
            postTimer.Interval = 1000;

            // set delCheckTimer Timer interval and start.
            delCheckTimer = new System.Timers.Timer();
            // delCheckTimer starts at once and ticks every second. Its handler stops the timer
            // while it runs and restarts it afterward.
            delCheckTimer.Elapsed += new ElapsedEventHandler(delCheckTimer_Tick);
            delCheckTimer.Interval = 1000;
            delCheckTimer.Enabled = true;
            delCheckTimer.Start();

            //Get OS information, a main important topic for server to deal with different OS.
            strOS = Obsaza.Utility.OSInfo.GetOSCode().ToString();

            //Shorten Manufacturer string (if it looks like alaphet Bar)
            int ii = stringManufacturer.IndexOf("  ");
            // Example: "ACME Corp   " is cut at the first double space to "ACME Corp", so single
            // spaces inside the name survive. The serial number and product name below are cut at
            // the first single space instead.
            if (ii >= 0)
                stringManufacturer = stringManufacturer.Substring(0, ii);

            //Shorten Serial number (if it looks like alaphet Bar)
            ii = stringSystemSerialNumber.IndexOf(" ");
            if (ii >= 0)
                stringSystemSerialNumber = stringSystemSerialNumber.Substring(0, ii);

            //Shorten Product Name (if it looks like alaphet Bar)
            ii = stringProductName.IndexOf(" ");
            if (ii >= 0)
                stringProductName = stringProductName.Substring(0, ii);

            //Read version and debug flag from registry.
            RegistryKey regkey;
            try
            {
                // Reads Version and DebugShowAll from the product key. A failure before the reads,
                // such as a null key, leaves versionString unchanged and ShowAllLog false.
                regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"));
                versionString = (string)regkey.GetValue("Version");
                try
                {
                    if ((string)regkey.GetValue("DebugShowAll") == "1")
                        ShowAllLog = true;
                }
                catch (Exception)
                {
                    ShowAllLog = false;
                }

                regkey.Close();
                regkey = null;
            }
            catch
            {

            }
        }

        /// <summary>
        /// Every per-user read and write in this class goes through one of these overloads. Because
        /// they create keys, even a plain read can leave an empty key behind.
        /// </summary>
        private RegistryKey Reg_GetCurrentUser(string regPath)
        {
            RegistryKey regkey = null;
            try
            {
                // CreateSubKey opens the key, or creates it if missing, with read-write access. On
                // failure this returns null, and callers end in their own catch blocks.
                // Named without a trailing '\', as Windows names it: Mono keeps "key\" apart from "key".
                regkey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(regPath.TrimEnd('\\'), RegistryKeyPermissionCheck.ReadWriteSubTree);
            }
            catch (Exception Reg_Err)
            {
                debugLog("INFO", "Reg_GetCurrentUser1 error:" + Reg_Err.Message);
            }
            return regkey;
        }

        /// <summary>
        /// Same as the one-argument overload, except the caller chooses the permission check mode.
        /// Failures are logged with a separate tag so the two overloads can be told apart in the
        /// log.
        /// </summary>
        private RegistryKey Reg_GetCurrentUser(string regPath, RegistryKeyPermissionCheck RegistryKeyPermission)
        {
            RegistryKey regkey = null;
            try
            {
                regkey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(regPath.TrimEnd('\\'), RegistryKeyPermission);
            }
            catch (Exception Reg_Err)
            {
                debugLog("INFO", "Reg_GetCurrentUser2 error:" + Reg_Err.Message);
            }
            return regkey;
        }

        //By Timer, check service running...
        private void postTimer_Tick(System.Object sender,
                                    System.Timers.ElapsedEventArgs e)
        {
            // Heartbeat that writes the current local time to SystemTrayStatus on each tick. In a
            // custom format, '/' and ':' become the current culture's date and time separators, so
            // the stored text depends on that culture. A null key makes SetValue throw; the
            // exception is logged and the tick ends.
            RegistryKey regkey;
            DateTime now_dt = DateTime.Now;

            try
            {
                //Set Tray Status to tell GUI, service is running and this status time.
                regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                regkey.SetValue("SystemTrayStatus", now_dt.ToString("yyyy/MM/dd HH:mm:ss"));
                regkey.Close();
            }
            catch (Exception errMsg)
            {
                debugLog("ERROR", "postTimer_Tick err:" + errMsg.Message);
            }
            regkey = null;
        }

        //By Timer, check delay event queue to execute delay event.
        private void delCheckTimer_Tick(System.Object sender, ElapsedEventArgs e)
        {
            // The timer is stopped while the handler runs, so a slow server call cannot let the
            // next Elapsed event start on another thread-pool thread. The outer catch ensures the
            // restart at the end is reached.
            delCheckTimer.Stop();
            delCheckTimer.Enabled = false;
            try
            {
                if (tempDeleteEventPath != null)
                {
                    if (tempDeleteEventPath.Count > 0)
                    {
                        foreach (object item in tempDeleteEventPath.Keys)
                        {
                            try
                            {
                                // The stored value is a DateTime.Ticks count in 100 ns units, so
                                // the TimeSpan gives the entry's age. Example: an entry recorded
                                // 1200 ms ago passes the 1000 ms check and is processed now, while
                                // one recorded 800 ms ago waits for a later tick.
                                long tickTime = (long)tempDeleteEventPath[item];
                                TimeSpan ts = new TimeSpan(DateTime.Now.Ticks - tickTime);

                                if (ts.TotalMilliseconds >= deleteEventWaitMSec * 2)
                                {
                                    string fp = "";
                                    fp = (String)item;

                                    string fkey = "";
                                    fkey = (string)tempDeletePathID[fp];

                                    //取得根目錄by磁碟/By使用者
                                    string myuserID = GetspecialFolderUerId(fp);

                                    // An empty folder ID skips the server delete, but the entry is
                                    // still removed below, so that event is dropped.
                                    if (fkey != "")
                                    {
                                        // Only a successful server delete updates the mirror data
                                        // and logs the history as OK. A failure is logged as Fail
                                        // and is not retried, because the entry is removed either
                                        // way.
                                        if (deleteFolderFile("FOLDER", fkey, false, myuserID))
                                        {
                                            debugLog("INFO", "delete cloud folder ok");

                                            DeleteFitemChangeMirrorValue(false, fp, "delCheckTimer_Tick");
                                            //set item deleted at FItem.

                                            addHistory("delete:" + fp, "OK", false);
                                        }
                                        else
                                        {
                                            debugLog("INFO", "delete fail");
                                            addHistory("delete:" + fp, "Fail", false);
                                        }
                                    }

                                    tempDeletePathID.Remove(fp);
                                    tempDeleteEventPath.Remove(fp);
                                }
                            }
                            catch { }
                        }
                    }
                }
            }
            catch
            { }

            delCheckTimer.Enabled = true;
            delCheckTimer.Start();
        }

        #endregion


        #region Get Mysync Folder infomation from the account.

        /// <summary>
        /// Asks the server for the account's sync folder ID by posting the token and user ID to the
        /// info relay's getmysyncfolder endpoint. It returns the id element's text on status 0. Any
        /// other status, or a parse failure, returns an empty string. Status 2 and status 20 also
        /// call their own handlers first.
        /// </summary>
        public string getMySyncFolderID()
        {
            string param, returnValue;
            string mysync = "";
            
            // Request mysyncfolder
            param = "<getmysyncfolder>";
            param += "<token>" + tokenString + "</token>";
            param += "<userid>" + userID + "</userid>";
            param += "</getmysyncfolder>";
            returnValue = postData(SURL1.infoRelayURL + "/folder/getmysyncfolder/", param, false);

            XmlDocument xmlDoc = null;
            XmlNodeList node = null;

            // The status is found by searching the raw reply text, tested in the order 0, 2, 20,
            // before any XML parsing.
            if (returnValue.IndexOf(@"<status>0</status>") != -1)
            {
                try
                {
                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml(returnValue);
                    // Expects a root element named getmysyncfolder with an id child. If either is
                    // missing, Item(0) returns null, the resulting exception is logged, and the
                    // result stays empty.
                    node = xmlDoc.SelectNodes("getmysyncfolder");
                    mysync = node.Item(0).SelectNodes("id").Item(0).InnerText;
                    node = null;
                    xmlDoc = null;
                }
                catch (Exception errMsg)
                {
                    debugLog("Error", "getmysyncfolder: Invalid XML." + errMsg.Message);
                }
            }
            else if (returnValue.IndexOf(@"<status>2</status>") != -1)
            {
                debugLog("Error", "getMySyncFolderID: Invalid username / password.");
                // Status 2 means the server rejected the credentials. After CallApiStatus2OP, the
                // stored token is cleared through setToken("").
                CallApiStatus2OP();
                setToken("");
                return "";
            }
            else if (returnValue.IndexOf(@"<status>20</status>") != -1)
            {
                debugLog("Error", "getMySyncFolderID: status 20");
                // Status 20 is passed to CallApiStatusNeedResetPwd and, unlike status 2, leaves
                // the token as it is.
                CallApiStatusNeedResetPwd();
                return "";
            }
            return mysync;
        }
        #endregion
    }
}
