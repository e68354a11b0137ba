/*
 * Runs a sync and backup client from a hidden, borderless, minimized form whose Load handler
 * starts the work. Main first refuses to run beside another process of the same name.
 * GetWorkIDInfo matches the program's startup folder against install paths listed in the machine
 * registry to set the product name, work ID and display names. Those fields then steer
 * ProductFullName and GetRealProductCurrentUserRegPath, which moves per-user registry paths into
 * the product's own subkey. postData sends each service request: it rereads throttle and proxy
 * settings from the per-user registry on every call, decodes the reply and records timing in
 * inlastCommand, which later request headers draw on. File watcher events are queued through
 * fswEvent onto one background thread, and GetPcId turns a WMI device or processor ID into a
 * 16-character machine id.
 */
using System;
using System.IO;
using System.Collections;
using System.Collections.Generic;
using System.Web;
using System.Drawing;
using System.Windows.Forms;
using System.Threading;
using System.Diagnostics;
using System.Net;
using System.Net.NetworkInformation;
using System.ComponentModel;
using System.Text;
using System.Data;
using System.Management;
using System.Reflection;
using Microsoft.Win32;
using Obsaza.Utility;
using obsaZaDLL;
using System.Globalization;
using log4net;
using log4net.Config;
using System.IO.Compression;
using WmiHandler = SelriNex.Utility.WmiHandler;


namespace RalvoRio
{
    public partial class Form1 : System.Windows.Forms.Form
    {
        /// <summary>
        /// Logger named after Form1; debugLog writes every message through it.
        /// </summary>
        private static log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        private FileSystemWatcher fsw = null;
        private List<FileSystemWatcher> sfsw = null;
        // The watchers' events are handled one at a time, in order, on one thread, as Windows raises them: Mono
        // raises each on a pool thread of its own, and the repeat checks of processNow would then let one change go
        // up twice at once, while handlers waiting there hold the pool that the web requests need.
        private readonly System.Collections.Concurrent.BlockingCollection<Action> fswEvents = new System.Collections.Concurrent.BlockingCollection<Action>();
        /// <summary>
        /// Consumer thread for fswEvents; it stays null until the first fswEvent call creates it,
        /// and is then kept.
        /// </summary>
        private Thread fswEventThread;

        /// <summary>
        /// Queues a watcher handler and, on first use, starts the single consumer thread. The null
        /// check and thread creation sit under a lock on fswEvents, so two events arriving together
        /// cannot start two consumers, which would break the one-at-a-time order. Add needs no lock
        /// because BlockingCollection is thread-safe, and an action added just after the thread
        /// starts simply waits in the queue.
        /// </summary>
        private void fswEvent(Action handle)
        {
            lock (fswEvents)
                if (fswEventThread == null)
                {
                    // GetConsumingEnumerable blocks while the queue is empty instead of ending, so
                    // this loop runs each action in arrival order until adding is completed.
                    // Marking it a background thread keeps it from holding the process open at
                    // exit.
                    fswEventThread = new Thread(() => { foreach (Action queued in fswEvents.GetConsumingEnumerable()) queued(); });
                    fswEventThread.IsBackground = true;
                    fswEventThread.Start();
                }
            fswEvents.Add(handle);
        }
        private DateTime lastSyncTime = DateTime.Now;

        string pcid = null;
        string encryptedUserID = null;

        private System.ComponentModel.IContainer components = null;

        private System.Collections.Hashtable SelectiveBusinessRule = null;
        public Lorravel.ServerURL SURL1;
        internal System.Collections.Hashtable languageString=null;

        private System.Timers.Timer syncScanTimer;
        private System.Timers.Timer backupScanTimer;
        private System.Timers.Timer tickTimer;

        private Hashtable SelectiveSyncRule = null;
        private Hashtable SelectiveTeamRule = null;

        string DBPath = null;
        string ComputerSeq = null;
        string backupFolderName = null;
 
        string lastEvent = "";
        long lastEventTime = 0;
        SimpleEncrypt enc = new SimpleEncrypt();

        private enum STATEAAA { STATE_normal_NonSign, STATE_confirm_NonSign, STATE_confirmCode_NonSign, STATE_reg1_NonSign, STATE_reg2_NonSign, STATE_normal_Sign, STATE_setup_Sign, EMPTY, VALID_TOKEN };
        private STATEAAA stateAAA;

        private string MSG1 = "";
        private string MSG2 = "";
        private string MSG3 = "";
        private string MSG4 = "";
        private string MSG5 = "";
        private string MSG6 = "";
        private string MSG7 = "";
        private string MSG8 = "";
        private string MSG9 = "";
        private string MSG10 = "";
        private string MSG11 = "";
        private string MSG12 = "";
        private string MSG_Normal_CurrentPackage = "";
        private string MSG_Normal_CurrentPackage1 = "";
        private string MSG_Normal_CurrentPackage2 = "";

        private Lorravel.AAA handleAAA;
        private obsaZaDLL.PublicFunction PF;
        private FileSystemWatcher sfsw_CH;




        /// <summary>
        /// Finds which registered product this copy of the program is, then loads that product's
        /// work ID, panel program file name and full name. Each value name under the Product key is
        /// one product whose value is an install folder; the folder equal to the startup folder,
        /// ignoring case and a trailing backslash, names the product. Registry reads are tried in
        /// the native view first and then under Wow6432Node, and failures are swallowed, so on a
        /// miss the fields keep their earlier values, which are empty at start.
        /// </summary>
        private void GetWorkIDInfo()
        {
            string localPath = "";
            string[] ValueList = null;
            string tempPath = Application.StartupPath;
            // An empty startup path skips everything, leaving strProductName empty so
            // ProductFullName falls back to its default.
            if (tempPath.Trim().Length > 0)
            {
                try
                {
                    ValueList = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\OBSAZA\\OmniStore\\Product", false).GetValueNames();
                }
                catch { }
                // OpenSubKey returns null when the key is absent, and calling GetValueNames on
                // that throws into the empty catch, so ValueList is still null here and the 32-bit
                // view is tried.
                if (ValueList == null) {
                    try
                    {
                        ValueList = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\Wow6432Node\\OBSAZA\\OmniStore\\Product", false).GetValueNames();
                    }
                    catch { }
                }
                // The native key can exist yet hold no values; that case also falls back to the
                // Wow6432Node view.
                if (ValueList != null && ValueList.Length == 0)
                {
                    try
                    {
                        ValueList = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\Wow6432Node\\OBSAZA\\OmniStore\\Product", false).GetValueNames();
                    }
                    catch { }
                }
                if (ValueList != null)
                {
                    if (ValueList.Length > 0)
                    {
                        string myPath = "";
                        myPath = tempPath.ToLower(System.Globalization.CultureInfo.CurrentCulture);
                        // Both sides end in exactly one backslash before comparing, so "c:\app"
                        // and "c:\app\" compare equal.
                        if (!myPath.EndsWith("\\")) myPath = myPath + "\\";
                        foreach (string tempText in ValueList)
                        {
                            try
                            {
                                // check is 32-bit or 64-bit
                                localPath = "";
                                try
                                {
                                    localPath = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\OBSAZA\\OmniStore\\Product", false).GetValue(tempText, "").ToString().ToLower(System.Globalization.CultureInfo.CurrentCulture);
                                }
                                catch { }
                                // A name listed in one view may have its path only in the other,
                                // so an empty native value is retried under Wow6432Node.
                                if (localPath.Trim().Length == 0)
                                {
                                    try
                                    {
                                        localPath = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\Wow6432Node\\OBSAZA\\OmniStore\\Product", false).GetValue(tempText, "").ToString().ToLower(System.Globalization.CultureInfo.CurrentCulture);
                                    }
                                    catch { }
                                }
                                if (!localPath.EndsWith("\\")) localPath = localPath + "\\";
                                // The loop does not stop at a match, so when several products
                                // point to this folder the last one enumerated wins.
                                if (localPath == myPath) strProductName = tempText;
                            }
                            catch { }
                        }
                    }
                }
                // With no matching product these lookups are skipped and the work ID and names
                // stay empty.
                if (strProductName.Trim().Length > 0)
                {
                    try
                    {
                        // The three reads share one try. If the WORKID key or value is missing,
                        // the exception or the empty default leaves strWorkID empty and the
                        // fallback below runs. If WORKID is found but PNAME or PFNAME is missing,
                        // the work ID is kept and no fallback is tried for the rest.
                        strWorkID = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\OBSAZA\\OmniStore\\Product\\WORKID", false).GetValue(strProductName, "").ToString();
                        strPanelAPFileName = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\OBSAZA\\OmniStore\\Product\\PNAME", false).GetValue(strProductName, "").ToString();
                        strProductFullName = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\OBSAZA\\OmniStore\\Product\\PFNAME", false).GetValue(strProductName, "").ToString();
                    }
                    catch {}
                    try
                    {
                        // Only an empty work ID triggers the Wow6432Node reads, which then
                        // overwrite all three fields together.
                        if (strWorkID == "")
                        {
                            strWorkID = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\Wow6432Node\\OBSAZA\\OmniStore\\Product\\WORKID", false).GetValue(strProductName, "").ToString();
                            strPanelAPFileName = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\Wow6432Node\\OBSAZA\\OmniStore\\Product\\PNAME", false).GetValue(strProductName, "").ToString();
                            strProductFullName = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\Wow6432Node\\OBSAZA\\OmniStore\\Product\\PFNAME", false).GetValue(strProductName, "").ToString();
                        }
                    }
                    catch {}
                }
            }
        }

        /// <summary>
        /// Without a product full name from the registry, the short fixed name is used.
        /// </summary>
        private string ProductFullName()
        {
            if (strProductFullName == "") return "WebStorage";
            else return strProductFullName;
        }

        /// <summary>
        /// Same as ProductFullName but with a longer fixed default; a registry full name overrides
        /// both alike.
        /// </summary>
        private string ProductFullNameM()
        {
            if (strProductFullName == "") return "Briveria WebStorage";
            else return strProductFullName;
        }


        /// <summary>
        /// Rewrites a current-user registry path so it lands under the product's own subkey of the
        /// home path; with no product name the path is returned untouched. A path already under
        /// home\product is returned as given. One under home\lorravel has that segment replaced,
        /// and anything else gets the product segment inserted right after the home path; both
        /// rewritten forms come back lowercased. With product "abc", home + "\LorraVel\" becomes
        /// home + "\abc\" and home + "\x" becomes home + "\abc\x", all in lowercase.
        /// </summary>
        private string GetRealProductCurrentUserRegPath(string RegPath)
        {
            string tmp = RegPath;
            string HomeRegPath = "software\\obsaza\\omnistore";
            if (strProductName.Length != 0)
            {
                if (RegPath.ToLower(CultureInfo.InvariantCulture).IndexOf(HomeRegPath + "\\" + strProductName) >= 0) tmp = RegPath;
                else if (RegPath.ToLower(CultureInfo.InvariantCulture).IndexOf(HomeRegPath + "\\lorravel") >= 0) tmp = RegPath.ToLower(CultureInfo.InvariantCulture).Replace(HomeRegPath + "\\lorravel", HomeRegPath + "\\" + strProductName);
                else tmp = RegPath.ToLower(CultureInfo.InvariantCulture).Replace(HomeRegPath, HomeRegPath + "\\" + strProductName);
            }
            return tmp;
        }


        private int MaxReplaceKeyLength = 150;
        private int ReplaceKeyPreFixLength = 100;

        bool isPrivate = false;
        bool HomeCloud_isHomeCloud = false;
        string HomeCloud_accesscode = "";
        string HomeCloud_SSL_Port = "";
        string PrivateDomain = "";
        string PrivateBrand = "";
        string PrivateAuthdomain = "";
        string PrivateSGURL = "";
        string PrivateSGAreaName = "";
        string PrivateShortCutName = "";
        string PrivateOpenIDUrl = "";
        bool PrivateOpenIDLogin = false;
        string PrivateOpenIDRequestTokenReturn = "";

        bool PrivateCollaborationEnable = true;
        bool PrivateTeamEnable = true;

        string setting_backupEnable = "0";

        string logit = "";
        string logPath = "";
        string lastChangeSeq="";
        double syncScanInterval=0;
        string mainSyncFolder="";
        string mainSyncFolderPath = "";

        string[] specialFolderLastChangeSeq = new string[100];
        string[] specialFolderIDList = new string[100];
        string[] specialFolderUserIDList = new string[100];
        string[] specialFolderDisplayList = new string[100];
        string[] specialFolderLocalPathList = new string[100];
        string[] specialFolderPrivilegeList = new string[100];
        string[] specialFolderExtList = new string[100];
        long[] specialFolderFileSizeLimitList = new long[100];
        string[] specialFolderUnSyncList = new string[100];
        System.Collections.ArrayList specialFolderUnSyncPathList = new System.Collections.ArrayList();
        int specialFolderListCount = 0;

        string[] backupFolderLastChangeSeq = new string[100];
        string[] backupFolderIDList = new string[100];
        string[] backupFolderDisplayList = new string[100];
        string[] backupFolderLocalPathList = new string[100];
        int backupFolderListCount = 0;

        string[] backupExcludeFolderLastChangeSeq = new string[100];
        string[] backupExcludeFolderIDList = new string[100];
        string[] backupExcludeFolderDisplayList = new string[100];
        string[] backupExcludeFolderLocalPathList = new string[100];
        int backupExcludeFolderListCount = 0;

        string mainLocalCollaborationPath = "";
        string mainLocalTeamFolderPath = "";
        string mainLocalBusinessFolderPath = "";
        string EeeStorageVersion = "";
        string serviceGatewayURL = "";
        string servicePortalURL = "";
        string userID = "";
        string userLanguage = "";
        string userPassword = "";
        string encryptedAPI = "";

        internal Hashtable fileList = new Hashtable();
        string programPath = Application.StartupPath;
        /// <summary>
        /// Per-user application data folder; the temporary download and upload folders and
        /// trunkFolderPath sit beneath it.
        /// </summary>
        string webStorageApplicationDataPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+"\\WebStorage";
        /// <summary>
        /// Only the drive letter of the application data folder is kept, so this folder and the
        /// mirror paths below sit at that drive's root. An AppData path on C: gives a folder
        /// directly under "C:\", and "C:\aws" for the mirror paths.
        /// </summary>
        string webStoragePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).Substring(0, 1) + ":\\Briveria WebStorage";
        string downloadTempPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+"\\WebStorage\\TempDownload";
        string uploadTempPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\WebStorage\\TempUpload";
        string trunkFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+"\\WebStorage\\UNIQUE";
        string mirrorFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).Substring(0, 1) + ":\\aws";
        string mirrorRootFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).Substring(0, 1) + ":\\aws";
        internal int realTrunkSize = 256;
        /// <summary>
        /// Unix epoch; postData subtracts it from DateTime.Now to get queryTime in seconds.
        /// </summary>
        internal DateTime unix_start_time = new DateTime(1970,1,1);
        internal int packageQuota = 0;
        internal int usedQuota = 0;
        internal int lastUsedQuota = 0;

        List<String> lostFileList = new List<String>();

        bool Business_IsBusinessAccount = false;
        string Business_BusinessFolderPath = "";

        System.Collections.ArrayList path_list = new System.Collections.ArrayList();
        int thread_alive = 0;

        internal Hashtable serverFileList = new Hashtable();

        public bool commandMode = true;
        public string commandUserID = "";
        public string commandUserPassword = "";

        public string defaultRootFolder = "";

        internal string eth0MACAddress = "";
        internal string stringUUID = "";
        internal string stringManufacturer = "";
        internal string stringProductName = "";
        internal string stringSystemSerialNumber = "";
        public string strOS = "";

        internal string sequenceID = "10001";
        internal string stringProgKey = "";
        internal string stringLastToken = "";

        internal string proxyIP = "";
        internal string proxyPort = "";
        internal string proxyID = "";
        internal string proxyPassword = "";
        internal string proxyDomain = "";
        /// <summary>
        /// postData rereads this from the registry on every call: "Y" uses the stored proxy, "A"
        /// follows the Internet Settings proxy, and anything else connects directly.
        /// </summary>
        internal string enableProxy = "0";

        //backup scan
        string maxBackupPC = "0";
        string PCFolderID = "-10000";
        /// <summary>
        /// Backup schedule defaults: the day list holds 1 through 7, and the window runs from 00:00
        /// to 23:59, the whole day.
        /// </summary>
        string backupDay = "1,2,3,4,5,6,7";
        string backupStartTime = "00:00";
        string backupStopTime = "23:59";
        string backupTimeTag = "";
        string mySyncFolderPath = "";
        bool isInitBackupScanCompleted = false;
        bool isInitSyncScanCompleted = false;
        //ini
        System.Data.DataSet DS = new System.Data.DataSet();
        System.Data.DataTable DT = new System.Data.DataTable();

        System.Data.DataSet DS2 = new System.Data.DataSet();
        System.Data.DataTable DT2 = new System.Data.DataTable();

        bool ShowAllLog = false;

        Lorravel.BulkProcess syncProcess1 = null;
        Lorravel.BulkProcess bigPackerProcess1 = null;
        Lorravel.LastCommandOP inlastCommand = new Lorravel.LastCommandOP();
        Lorravel.BulkProcess collaborationProcess1 = null;

        string strWorkID = "";
        string strProductFullName = "";
        string strPanelAPFileName = "";
        string strProductName = "";

        /// <summary>
        /// When true, postData asks the server for a gzip reply through X-Omni-Resp-Encoding;
        /// decompression still happens only when the reply's Content-Encoding is gzip.
        /// </summary>
        bool UseGZIP = true;

        public CultureInfo MirrorReplaceKeyDeCulture = CultureInfo.CurrentCulture;

        int local_sync_count = 199;
        long local_Scan_Sec_Max = 1800;
        long local_Scan_Sec_count = 3600;

        long Server_Scan_OnLine_Sec_count = 0;
        long Server_Scan_OnLine_Sec_Max = 600;

        bool syncScanTimerIsOP = false;

        public Form1()
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }

            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // Form1
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 15);
            this.ClientSize = new System.Drawing.Size(0, 0);
            this.ControlBox = false;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.MaximizeBox = false;
            this.Name = "Form1";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "EeeSync";
            this.WindowState = System.Windows.Forms.FormWindowState.Minimized;
            this.Load += new System.EventHandler(this.Form1_Load);
            this.ResumeLayout(false);

        }
        #endregion


        /// <summary>
        /// Entry point; STAThread gives the Windows Forms message loop the single-threaded
        /// apartment it needs. A second copy prints a short marker and returns before any form is
        /// built, so only the first running copy does any work.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            if (PrevInstance())
            {
                Console.WriteLine("XXX");
                // No message loop runs yet, so it is the return below that ends this copy.
                Application.Exit();
                return;
            }
            Form1 form1 = new Form1();

            // Load ends the program with Application.Exit() (no account signed in); Mono's message loop then goes
            // on to show the form it has disposed, which throws once the program has ended.
            try
            {
                Application.Run(form1);
            }
            catch (ObjectDisposedException)
            {
            }
        }

        /// <summary>
        /// Counts processes sharing this one's name, itself included, so a count of 2 or more means
        /// another copy is running. Any other program with the same process name counts too.
        /// </summary>
        static bool PrevInstance()
        {
            if (Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length > 1)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Sends a message to log4net at a level picked by type. "ERROR" logs as error, "INFO" as
        /// info, and any other type is prefixed onto an info message, so debugLog("WARN", "x") logs
        /// "WARN x" at info. A null message is logged as empty, and logging failures are swallowed
        /// so the caller is never interrupted by them.
        /// </summary>
        private void debugLog(string type, string strLog)
        {
            try
            {
                if (strLog == null) strLog = "";
                switch (type)
                {
                    case "ERROR":
                        log.Error(strLog);
                        break;
                    case "INFO":
                        log.Info(strLog);
                        break;
                    default:
                        log.Info(type + " " + strLog);
                        break;
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Clears the stored MySyncFolder change sequence for the current user by writing an empty
        /// string into the ChangeSeq subkey under userID. GetRealProductCurrentUserRegPath first
        /// moves the path under the product. Nothing here catches errors, so a failure to open or
        /// write the key reaches the caller.
        /// </summary>
        private void resetMySyncFolderChangeSeq()
        {
            Microsoft.Win32.RegistryKey RegistryKey1 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\") + this.userID + "\\ChangeSeq", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
            RegistryKey1.SetValue("MySyncFolder", "");
            RegistryKey1.Close();
            RegistryKey1 = null;
        }

        /// <summary>
        /// Seeds the main sync folder from the MySyncFolderSample directory in the program folder.
        /// This happens only when syncProcess1 reports no change sequence ("0" or null) and the
        /// folder looks new. Any error, including a null syncProcess1, is logged and swallowed.
        /// </summary>
        private void copyMySyncFolderSample()
        {
            try
            {
                string lastChangeSeq = syncProcess1.getMySyncFolderChangeSeq();
                debugLog("INFO", "Load Seq change. MySyncFolder:" + this.lastChangeSeq.ToString());
                if (lastChangeSeq == "0" || lastChangeSeq == null)
                {
                    debugLog("INFO", "MySyncFolder changeseq is null, copy sample files:" + this.programPath + "\\MySyncFolderSample");
                    DirectoryInfo sourceInfo = new DirectoryInfo(this.programPath + "\\MySyncFolderSample");
                    DirectoryInfo targetInfo = new DirectoryInfo(this.mainSyncFolderPath);

                    // Both lists start empty, so a missing target folder counts as having no files
                    // and no folders.
                    string[] folderList = new string[0];
                    string[] fileList = new string[0];

                    if (System.IO.Directory.Exists(this.mainSyncFolderPath))
                    {
                        folderList = System.IO.Directory.GetDirectories(this.mainSyncFolderPath, "*");
                        fileList = System.IO.Directory.GetFiles(this.mainSyncFolderPath, "*.*");
                    }
                    // The test uses "or": the copy runs when either list is empty, so a folder
                    // with three files and no subfolders still gets the samples.
                    if (fileList.Length == 0 || folderList.Length == 0)
                    {
                        debugLog("INFO", "new is brand new");
                        CopyAll(sourceInfo, targetInfo);
                        debugLog("INFO", "MySyncFolder sample copy done.");
                    }
                }
            }
            catch (Exception ex)
            {
                debugLog("ERROR", "copyMySyncFolderSample program error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
            }
        }


        //HomeCloud

        public bool HomeCloud_isLocalAccess()
        {
            // Home Cloud Setting
            try
            {
                // A cast of a non-string HCLA value throws, and that or any other exception reads
                // as remote access; only the exact string "1" means local. postData uses a true
                // result to skip upload throttling.
                Microsoft.Win32.RegistryKey RegistryKey1 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"));
                if ((string)RegistryKey1.GetValue("HCLA") == "1") return true;
                else return false;
            }
            catch {
                return false;
            }
        }

        /// <summary>
        /// Non-backup form of the request; passes false for isBackup.
        /// </summary>
        private string postData(string rUrl, string dataStr)
        {
            return postData(rUrl, dataStr, false);
        }
        /// <summary>
        /// Sends one request to rUrl and returns the reply text, or "999" on any exception. A
        /// non-empty dataStr is sent as a UTF-8 POST body; an empty one makes a GET. Each call also
        /// stamps SystemTrayStatus, rereads throttle and proxy settings, and records the round trip
        /// in inlastCommand and reachability in LCTWS. When encryptedAPI is "1", the body is
        /// encrypted before sending and the reply decrypted after reading, so callers see plain
        /// text.
        /// </summary>
        private string postData(string rUrl, string dataStr, bool isBackup)
        {
            // The copy of sequenceID is replaced at once by GetSID's result, which becomes the sid
            // in the Cookie header.
            string cSID = sequenceID;
            cSID = GetSID(isBackup);
            int maxKbps = 0;
            string postData1 = "";

            try
            {
                // dataStr now holds the encrypted form, so the POST/GET choice, the byte length
                // and transDataSize all use the encrypted text.
                if (encryptedAPI == "1") dataStr = enc.StringEncrypt(dataStr);
                // Create a new HttpWebRequest object.

                System.Net.WebRequest req = System.Net.WebRequest.Create(rUrl);

                // set Method
                if (dataStr.Length > 0)
                {
                    req.Method = "POST";
                }
                else
                {
                    req.Method = "GET";
                }

                System.Net.WebProxy wp;


                // set Proxy
                Microsoft.Win32.RegistryKey prefReg = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                // Written before the request is sent, as an unpadded year/month/day
                // hour:minute:second stamp, so it marks an attempt rather than a success.
                prefReg.SetValue("SystemTrayStatus", System.DateTime.Now.Year + "/" + System.DateTime.Now.Month + "/" + System.DateTime.Now.Day + " " + System.DateTime.Now.Hour + ":" + System.DateTime.Now.Minute + ":" + System.DateTime.Now.Second);
                // Convert.ToInt32 of a missing value yields 0, and missing strings come back null;
                // neither throws. A non-numeric speed or a value of another type does throw, and
                // then every setting drops to its no-limit, no-proxy default.
                try
                {
                    maxKbps = System.Convert.ToInt32((string)prefReg.GetValue("UploadSpeedInKbps"));
                    enableProxy = (string)prefReg.GetValue("UseProxy");
                    proxyID = (string)prefReg.GetValue("ProxyUID");
                    proxyPassword = (string)prefReg.GetValue("ProxyPassword");
                    proxyIP = (string)prefReg.GetValue("ProxyUrl");
                    proxyPort = (string)prefReg.GetValue("ProxyPort");
                }
                catch (Exception ex1)
                {
                    debugLog("ERROR", "Load proxy setting from registry key failed.");
                    maxKbps = 0;
                    enableProxy = "N";
                    proxyID = "";
                    proxyPassword = "";
                    proxyIP = "";
                    proxyPort = "";
                }
                prefReg = null;

                // A null or unrecognized UseProxy falls through to the last branch, and the
                // request goes direct.
                if (enableProxy == "Y")
                {
                    // Expect100Continue is process-wide, so once a proxy is used, every later
                    // request sends its body without waiting for a 100 Continue reply.
                    System.Net.ServicePointManager.Expect100Continue = false;
                    // Only host and port come from the registry, and the scheme is always http.
                    // proxyDomain is not read from the registry here, so it keeps whatever it
                    // holds, which is empty at start.
                    string pAddress = "http://" + proxyIP + ":" + proxyPort + "/";
                    wp = new System.Net.WebProxy(pAddress);
                    if (proxyID.Length > 0)
                    {
                        NetworkCredential wpcc = new NetworkCredential(proxyID, proxyPassword);
                        if (proxyDomain.Length > 0)
                        {
                            wpcc.Domain = proxyDomain;
                        }
                        wp.Credentials = wpcc;
                    }
                    req.Proxy = wp;
                }
                else if (enableProxy == "A")
                {
                    // Auto Detect
                    int IE_proxy_enable = 0;
                    string IE_proxy_server = "";
                    // Auto mode borrows the current user's Internet Settings proxy.
                    Microsoft.Win32.RegistryKey prefReg_AUTO = Reg_GetCurrentUser("Software\\Microsoft\\Windows\\CurrentVersion\\Internet Settings\\");
                    try
                    {
                        // ProxyEnable is a DWORD; a missing value unboxes null and throws, which,
                        // like any other read error, turns auto mode into a direct connection.
                        IE_proxy_enable = (int)prefReg_AUTO.GetValue("ProxyEnable");
                        IE_proxy_server = (string)prefReg_AUTO.GetValue("ProxyServer");
                        // A per-protocol list such as "http=proxyhost:80;https=proxyhost:443" is
                        // cut down to the http entry, "proxyhost:80"; a single "host:port" with no
                        // "http=" is used whole.
                        string[] ieProxyArray = IE_proxy_server.Split(';');
                        for (int i = 0; i < ieProxyArray.Length; i++)
                        {
                            if (ieProxyArray[i].IndexOf("http=") >= 0)
                            {
                                IE_proxy_server = ieProxyArray[i].Substring(ieProxyArray[i].IndexOf("http=") + 5);
                            }
                        }
                    }
                    catch (Exception ex1)
                    {
                        IE_proxy_enable = 0;
                        IE_proxy_server = "";
                    }

                    if (IE_proxy_enable == 1)
                    {
                        System.Net.ServicePointManager.Expect100Continue = false;
                        wp = new System.Net.WebProxy(IE_proxy_server);
                        wp.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials;
                        req.Proxy = wp;
                    }
                    else req.Proxy = null;
                }
                else req.Proxy = null;
                // set Header
                string agentInfo = "Cookie=OMNISTORE_VER=1_0;";
                // inlastCommand is the same object that setLastCommandData updates after each
                // successful reply, so the figures added here can come from an earlier request.
                agentInfo = inlastCommand.AddLastCommandToHeader(agentInfo);
                // The rand ticks make each Cookie value differ from the last one; OS_VER joins the
                // major and minor version with a space.
                agentInfo = agentInfo + ";c=0;v=" + EeeStorageVersion + ";EEE_MANU=" + stringManufacturer + ";EEE_PROD=" + stringProductName + ";OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor) + ";sid=" + cSID + ";rand=" + DateTime.Now.Ticks + "";
                req.Headers.Add("Cookie", agentInfo);
                if (UseGZIP)
                {
                    req.Headers.Add("X-Omni-Resp-Encoding", "gzip");
                }

                UTF8Encoding encoding = new UTF8Encoding();
                // ContentLength below is this byte count, which exceeds dataStr.Length when the
                // text has non-ASCII characters.
                byte[] outgoingData = encoding.GetBytes(dataStr);

                if (req.Method == "POST")
                {
                    req.ContentLength = outgoingData.Length;
                    Stream outStream = req.GetRequestStream();
                    // Throttling applies only for settings from 1 to 1999 and never to local
                    // home-cloud access; 0, or 2000 and up, sends at full speed.
                    if (maxKbps > 0 && maxKbps < 2000 && HomeCloud_isLocalAccess() == false)
                    {
                        int maxKBytes = maxKbps;

                        // The body goes out in 1 KB chunks with a pause of 1000 / maxKbps
                        // milliseconds after each, so the setting acts as kilobytes per second:
                        // 100 gives 10 ms per chunk, about 100 KB/s at most. Integer division
                        // makes the pause 0 for any value above 1000, so 1500 throttles nothing.
                        for (int i = 0; i < outgoingData.Length; i = i + 1024)
                        {
                            if (outgoingData.Length - i < 1024) outStream.Write(outgoingData, i, outgoingData.Length - i);
                            else outStream.Write(outgoingData, i, 1024);
                            Thread.Sleep(1000 / maxKBytes);
                        }
                    }
                    else
                    {
                        outStream.Write(outgoingData, 0, outgoingData.Length);
                    }
                    outStream.Close();
                }

                // The clock starts after the body is written, so spendTime covers waiting for and
                // reading the reply, not the upload.
                DateTime postStartDateTime = DateTime.Now;
                System.Net.HttpWebResponse httpWResp1 = (System.Net.HttpWebResponse)req.GetResponse();

                string readerValue = "";
                StringBuilder sbr = new StringBuilder("");
                // Decompression errors are swallowed, leaving the reply empty rather than failing
                // the call.
                if (httpWResp1.ContentEncoding == "gzip")
                {
                    StringBuilder resultb = new StringBuilder();
                    try
                    {
                        GZipStream stream = new GZipStream(httpWResp1.GetResponseStream(), CompressionMode.Decompress);
                        int totalCount = 0, readCount = 0;
                        byte[] buffer = new byte[256];

                        using (System.IO.StreamReader sr = new System.IO.StreamReader(stream, encoding))
                        {
                            postData1 = sr.ReadToEnd();
                        }
                    }
                    catch
                    {
                    }
                }
                else
                {
                    using (System.IO.StreamReader sr = new System.IO.StreamReader(httpWResp1.GetResponseStream(), encoding))
                    {
                        postData1 = sr.ReadToEnd();
                    }
                }

                // Close the response to free resources.
                httpWResp1.Close();

                DateTime postEndDateTime = DateTime.Now;
                // DateTime.Now is local time and the epoch value has no kind, so queryTime is
                // seconds since 1970 on the local clock, offset from UTC by the time zone.
                Int64 queryTime = System.Convert.ToInt64((postEndDateTime - unix_start_time).TotalSeconds);
                Int64 spendTime = (Int64)(postEndDateTime - postStartDateTime).TotalMilliseconds;
                string lastCommand = rUrl;
                if (encryptedAPI == "1") postData1 = enc.StringDecrypt(postData1);

                // Both lengths count characters, not bytes: the sent text after encryption and the
                // reply after decryption.
                Int64 transDataSize = dataStr.Length + postData1.Length;

                inlastCommand.setLastCommandData(lastCommand, queryTime, spendTime, transDataSize);

                encoding = null;

                //check if Internet Connection is OK
                try
                {
                    // An empty LCTWS marks the service as reachable again after a success.
                    Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree).SetValue("LCTWS", "");
                }
                catch {}

                return postData1;
            }
            catch (System.Net.WebException ex)
            {
                try
                {
                    // Only a WebException sets LCTWS to "1"; other exceptions leave it as it was.
                    Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree).SetValue("LCTWS", "1");
                }
                catch { }

                debugLog("ERROR", "program error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
                // The same "999" comes back for network and other errors, so callers cannot tell
                // them apart by the result.
                return "999";
            }
            catch (Exception ex)
            {
                debugLog("ERROR", "program error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
                return "999";
            }
        }

        /// <summary>
        /// Builds a 16-character machine id from the WMI PNP device id, or from the processor id if
        /// that is empty. Longer ids keep their last 16 characters; shorter ones are repeated and
        /// cut, so "ABC123" becomes "ABC123ABC123ABC1".
        /// </summary>
        string GetPcId()
        {
            string _strPCID = "";
            // Where WMI is not there (it throws), the PC id is empty, as when it has no value.
            try
            {
                _strPCID = WmiHandler.getPNPDeviceID();
                if (_strPCID.Length == 0) _strPCID = WmiHandler.getProcessorId();
            }
            catch { }

            // An empty id has to skip the doubling loop below, since doubling an empty string
            // never reaches 16 characters.
            if (_strPCID.Length == 0)
            {
                
            }
            else if (_strPCID.Length > 16)
            {
                _strPCID = _strPCID.Substring(_strPCID.Length - 16, 16);
            }
            else
            {
                while (_strPCID.Length < 16)
                {
                    _strPCID += _strPCID;
                }

                _strPCID = _strPCID.Substring(0, 16);
            }
            return _strPCID;
        }



        private void SystemEvents_PowerModeChanged(object sender, Microsoft.Win32.PowerModeChangedEventArgs e)
        {
        }

        private void Application_ApplicationExit(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// BitConverter gives dash-separated uppercase pairs like "0A-FF"; removing the dashes
        /// leaves "0AFF", two hex digits per byte, and an empty array gives "".
        /// </summary>
        string ByteArrayToString(byte[] ba)
        {
            string hex = BitConverter.ToString(ba);
            return hex.Replace("-", "");
        }

        /// <summary>
        /// UnicodeEncoding is UTF-16 little-endian and GetBytes adds no byte order mark, so each
        /// character yields four hex digits, low byte first: "A" becomes "4100".
        /// </summary>
        private string StringToHex(string str)
        {
            UnicodeEncoding enc = new UnicodeEncoding();
            byte[] tmpByte = enc.GetBytes(str);
            return ByteArrayToString(tmpByte);
        }


    }
}
