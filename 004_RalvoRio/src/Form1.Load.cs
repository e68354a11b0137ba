/*
 * Runs the form's startup: it resolves the working folders, reads the machine identity, configures
 * log4net, reads product and per-user settings from the current-user registry, optionally applies
 * private or home cloud settings from a resx file, loads localized messages, creates the scan
 * timers and, in command mode, hides the form and calls init. The same partial class holds the
 * helpers this startup uses: mapping a local path into the mirror folder to prune bookmark
 * mirrors, reading language resx files into languageString, and turning hex strings into bytes.
 * addSpecialFolder registers a synced folder in parallel arrays indexed by specialFolderListCount
 * and attaches a FileSystemWatcher whose handlers depend on a two-hex-digit privilege string,
 * which the is...FromPrivilegeString helpers also decode.
 */
using System;
using System.Drawing;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;
using System.Diagnostics;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;
using System.Runtime.InteropServices;
using System.Reflection;
using Microsoft.Win32;
using System.IO;
using System.Globalization;
using System.Resources;
using System.Text;
using System.Security.Policy;
using log4net;

using Obsaza.Utility;

namespace RalvoRio 
{
    public partial class Form1 : Form
    {
        
        #region "*** Form1 Events ***"

        /// <summary>
        /// Form1 Load
        /// 1.INIT Logfile
        /// 2.System Event Handler [Power Mode, Close Event]
        /// </summary>
        private void Form1_Load(object sender, EventArgs e)
        {           
            #region 設定路徑
            // Path setup is wrapped in an empty catch, so an exception here skips any assignments
            // after it and leaves those fields with their earlier values.
            try
            {
                // GetWorkIDInfo runs first because strWorkID is used to build mirrorFolderPath
                // below.
                GetWorkIDInfo();
                // The AppData-based paths are assigned only if isPrivate is already true at this
                // point; the resx checks further down set isPrivate later in this method.
                if (isPrivate)
                {
                    logpath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + System.IO.Path.DirectorySeparatorChar + ProductFullName() + System.IO.Path.DirectorySeparatorChar;
                    webStorageApplicationDataPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\" + ProductFullName();
                    webStoragePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).Substring(0, 1) + ":\\" + ProductFullNameM();
                    downloadTempPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\" + ProductFullName() + "\\TempDownload";
                    uploadTempPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\" + ProductFullName() + "\\TempUpload";
                    trunkFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\" + ProductFullName() + "\\UNIQUE";
                }
                // Always set, whatever isPrivate is: with AppData on drive C this gives "C:\aws\"
                // followed by strWorkID.
                mirrorFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).Substring(0, 1) + ":\\aws\\" + strWorkID;
            }
            catch { }
            try
            {
                // CreateDirectory also creates missing parent folders and does nothing if the
                // folder exists.
                Directory.CreateDirectory(downloadTempPath);
                Directory.CreateDirectory(uploadTempPath);
                Directory.CreateDirectory(trunkFolderPath);
                Directory.CreateDirectory(mirrorFolderPath);

                debugLog("Info", "My Path: " + webStoragePath);
                debugLog("Info", "Download Path: " + downloadTempPath);
                debugLog("InfoR", "Upload Path: " + uploadTempPath);
                debugLog("Info", "TrunkFolder Path: " + trunkFolderPath);
                debugLog("Info", "mirrorFolderPath Path: " + mirrorFolderPath);
            }
            catch
            {
                // A failure on any one folder jumps here, so the remaining folders in the try are
                // not created in this pass.
                debugLog("ERROR", "Directory creation error.");
                debugLog("ERROR", "My Path: " + webStoragePath);
                debugLog("ERROR", "Download Path: " + downloadTempPath);
                debugLog("ERROR", "Upload Path: " + uploadTempPath);
                debugLog("ERROR", "TrunkFolder Path: " + trunkFolderPath);
            }
            
            #endregion
            
            #region 其他設定 [ PowerModeChanged , ApplicationExit ]
            try
            {
                // The form is made borderless-tool-style, hidden from the taskbar and shrunk to
                // zero size before any settings are read.
                enc = new SimpleEncrypt();

                this.Hide();
                FormBorderStyle = FormBorderStyle.SizableToolWindow;
                ShowInTaskbar = false;
                Width = 0;
                Height = 0;
                Refresh();

                stringManufacturer = GetManufacturer();
                stringSystemSerialNumber = GetMachineID();
                stringUUID = GetUUID();
                stringProductName = GetProductName();
                eth0MACAddress = GetMacAddress();
                strOS = OSInfo.GetOSCode().ToString();

                // Cuts the manufacturer at the first double space, e.g. "ABC  Corp" becomes "ABC";
                // a single space is kept.
                int ss_1_index = stringManufacturer.IndexOf("  ");
                if (ss_1_index >= 0)
                    stringManufacturer = stringManufacturer.Substring(0, ss_1_index);
                // The serial number is cut at the first single space, e.g. "X12 34" becomes "X12".
                ss_1_index = stringSystemSerialNumber.IndexOf(" ");
                if (ss_1_index >= 0)
                    stringSystemSerialNumber = stringSystemSerialNumber.Substring(0, ss_1_index);

                // LogPath is put in the log4net global context before Configure reads
                // awsservice.config, so the value exists when appenders are built from that file.
                log4net.GlobalContext.Properties["LogPath"] = logpath + "Logs";
                log4net.Config.XmlConfigurator.Configure(new FileInfo(Application.StartupPath + Path.DirectorySeparatorChar + "awsservice.config"));
                log = LogManager.GetLogger("AwsService");

                // Both handlers stay attached for the life of the process; they are added only
                // after the logger exists.
                SystemEvents.PowerModeChanged +=
                    new PowerModeChangedEventHandler(SystemEvents_PowerModeChanged);
                Application.ApplicationExit += new EventHandler(Application_ApplicationExit);

                debugLog("INFO", "program start");
                debugLog("INFO", "command mode = " + commandMode.ToString());

                RegistryKey uReg = null;
                uReg = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel")); ;

                servicePortalURL = (string)uReg.GetValue("servicePortalURL");
                if (servicePortalURL == null) servicePortalURL = "https://syncportal01.example";
                if(servicePortalURL.StartsWith("http://"))
                    servicePortalURL = servicePortalURL.Replace("http://", "https://");
                debugLog("INFO", "service portal url = " + servicePortalURL);

                // The gateway URL is only read and logged here; a null value is logged as an empty
                // string.
                serviceGatewayURL = (string)uReg.GetValue("serviceGatewayURL");
                debugLog("INFO", "saved service gateway url = " + serviceGatewayURL);

                programPath = Application.StartupPath;
                debugLog("INFO", "program path = " + programPath);

                EeeStorageVersion = (string)uReg.GetValue("Version");
                debugLog("INFO", "eeestorageversion = " + EeeStorageVersion);

                Assembly asm = Assembly.GetExecutingAssembly();
                FileVersionInfo fvi = FileVersionInfo.GetVersionInfo(asm.Location);
                // Records this executable's product version in the registry each time the program
                // starts.
                uReg.SetValue("ComponentVersion", fvi.ProductVersion);

                // pcid is the key that RegistryDecode and GetUid use below, so it must be read
                // before those calls.
                pcid = GetPcId();

                //檢查是不是私有雲
                if (File.Exists(programPath + "\\LANGUAGE\\PrivateCloud.resx"))
                    isPrivate = true;

                //uploader HomeCloud 檢查是不是Home Cloud 

                if (File.Exists(programPath + "\\LANGUAGE\\HomeCloud.resx"))
                {
                    // A home cloud install is also treated as private, so it goes through the
                    // private branch below.
                    HomeCloud_isHomeCloud = true;
                    isPrivate = true;
                }

                // Home cloud reads HomeCloud.resx; otherwise PrivateCloud.resx is read, and any
                // read or cast error is swallowed, keeping whatever keys were applied before it.
                if (isPrivate || HomeCloud_isHomeCloud)
                {
                    bool Private_sgflag = false;
                    bool Private_SSLFlag = false;

                    #region 私有雲讀語系檔
                    try
                    {
                        ResXResourceReader rrcwd ;

                        if (HomeCloud_isHomeCloud)
                            rrcwd = new ResXResourceReader(programPath + "\\LANGUAGE\\HomeCloud.resx");
                        else
                            rrcwd = new ResXResourceReader(programPath + "\\LANGUAGE\\PrivateCloud.resx");
                        
                        // Keys and values are trimmed before comparing; flag values count only
                        // when they are exactly "YES", and a later duplicate key overwrites an
                        // earlier one.
                        foreach (DictionaryEntry keyVal in rrcwd)
                        {
                            if (((string)keyVal.Key).Trim() == "domain")
                                PrivateDomain = ((string)keyVal.Value).Trim();
                            else if (((string)keyVal.Key).Trim() == "Brand")
                                PrivateBrand = ((string)keyVal.Value).Trim();
                            else if (((string)keyVal.Key).Trim() == "Authdomain")
                                PrivateAuthdomain = ((string)keyVal.Value).Trim();
                            else if (((string)keyVal.Key).Trim() == "SG_URL")
                                PrivateSGURL = ((string)keyVal.Value).Trim();
                            else if (((string)keyVal.Key).Trim() == "SG_AreaName")
                                PrivateSGAreaName = ((string)keyVal.Value).Trim();
                            else if (((string)keyVal.Key).Trim() == "ShortCutName")
                                PrivateShortCutName = ((string)keyVal.Value).Trim();
                            else if (((string)keyVal.Key).Trim() == "SG_Url_Input")
                            {
                                if (((string)keyVal.Value).Trim() == "YES")
                                    Private_sgflag = true;
                            }
                            else if (((string)keyVal.Key).Trim() == "Pass_SSL_ERROR")
                            {
                                if (((string)keyVal.Value).Trim() == "YES")
                                    Private_SSLFlag = true;
                            }
                            else if (((string)keyVal.Key).Trim() == "CollaborationEnable")
                            {
                                if (((string)keyVal.Value).Trim() == "YES")
                                    PrivateCollaborationEnable = true;
                                else
                                    PrivateCollaborationEnable = false;
                            }
                            else if (((string)keyVal.Key).Trim() == "TeamEnable")
                            {
                                if (((string)keyVal.Value).Trim() == "YES")
                                    PrivateTeamEnable = true;
                                else
                                    PrivateTeamEnable = false;
                            }
                            else if (((string)keyVal.Key).Trim() == "OpenIDUrl")
                            {
                                // The mere presence of an OpenIDUrl entry turns on OpenID login,
                                // whatever its value.
                                PrivateOpenIDUrl = ((string)keyVal.Value).Trim();
                                PrivateOpenIDLogin = true;
                            }
                        }
                    }
                    catch (Exception exp)
                    {
                    }
                    // Home cloud forces both the SG and SSL flags on and reads its access code and
                    // SSL port from the registry, the code decoded with pcid.
                    if (HomeCloud_isHomeCloud)
                    {
                        HomeCloud_accesscode = RegistryDecode(pcid, (string)uReg.GetValue("accesscode", ""));
                        HomeCloud_SSL_Port = (string)uReg.GetValue("HCSSLPort", "");
                        Private_SSLFlag = true;
                        Private_sgflag = true;
                    }
                    
                    #endregion

                    if (PrivateOpenIDLogin)
                    {
                        // The stored OpenID token value is only read when the resx enabled OpenID
                        // login.
                        PrivateOpenIDRequestTokenReturn = RegistryDecode(pcid, (string)uReg.GetValue("OIDRR", ""));
                    }

                    // Any of these flags replaces the SG URL from the resx with the user-entered
                    // one from the registry.
                    if (Private_sgflag || Private_SSLFlag || HomeCloud_isHomeCloud)
                    {
                        #region 判斷SG url
                        PF = obsaZaDLL.PublicFunction.GetPF("200809170900", "");

                        debugLog("INFO", "Get PrivateSGURL From Reg UserInputSG");

                        if (HomeCloud_isHomeCloud)
                        {
                            // For home cloud the pass-SSL-error setting is given the user-input SG
                            // URL with "/sg/" removed; other private installs pass an empty
                            // string.
                            PF.SetPassSslError(PF.PrivateClientUserInputSG_Url.Replace("/sg/", ""));
                        }
                        else
                        {
                            PF.SetPassSslError("");
                        }
                        try
                        {
                            PrivateSGURL = (string)uReg.GetValue("UserInputSG", "");
                            PrivateSGURL = PrivateSGURL.ToLower();
                            
                            
                            if (!String.IsNullOrEmpty(PrivateSGURL))
                            {
                                if (PrivateSGURL.StartsWith("http://"))
                                    PrivateSGURL = PrivateSGURL.Replace("http://", "https://");
                                else if (PrivateSGURL.StartsWith("https://"))
                                    PrivateSGURL = PrivateSGURL;
                                else
                                    PrivateSGURL = "https://" + PrivateSGURL;
                            }
                                
                        }
                        catch (Exception exp)
                        {
                            debugLog("ERROR", "Get PrivateSGURL From Reg UserInputSG Error:" + exp.Message);
                        }
                        #endregion


                    }
                }

                // The current user id is derived from pcid; an empty id or one starting with "@@"
                // is treated as invalid.
                userID = GetUid(pcid);

                debugLog("INFO", "current userid =" + userID);
                if ((userID == "") || (userID.StartsWith("@@")))
                {
                    debugLog("INFO", "userid error:" + userID);
                    debugLog("Error", "F1 load End App");
                    // Application.Exit asks the message loop to end; it does not return from this
                    // method by itself.
                    Application.Exit();
                }

                RegistryKey userReg = null;
                try
                {
                    // The account counts as business only when IsBusiness is exactly "1"; any
                    // exception while reading it leaves the flag false.
                    userReg = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID)); ;
                    if ((string)userReg.GetValue("IsBusiness") == "1")
                    {
                        Business_IsBusinessAccount = true; ;
                    }
                    else
                    {
                        Business_IsBusinessAccount = false; ;
                    }
                }
                catch
                {
                    Business_IsBusinessAccount = false; ;
                }

                try
                {
                    if (Business_IsBusinessAccount)
                    {
                        // The business folder path is read from a separate Business subkey, and a
                        // failure there is ignored.
                        userReg = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting\\Business"));
                        Business_BusinessFolderPath = (string)userReg.GetValue("MyBusinessFolderPath");
                    }
                }
                catch
                {
                }

                

                // Writes an empty value first, then the user id, so CurrentUser ends as userID.
                uReg.SetValue("CurrentUser", "");
                uReg.SetValue("CurrentUser", userID);


                //clear watch folder mirror bookmark
                clearBookmarkMirror(userID);

                // From here uReg points at the user's BackupSetting key, not the product key used
                // above.
                uReg = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));
                
                //如果登錄檔內的鍵值清空或有誤 則給相關值
                if ((string)uReg.GetValue("AWSEnable") == null)
                {
                    debugLog("INFO", "Can't find AWSEnable");
                    uReg.SetValue("AWSEnable", "1");
                    uReg.SetValue("BackupEnable", "1");
                    uReg.SetValue("HideBackupOverlayIcon", "0");
                    uReg.SetValue("HideSyncOverlayIcon", "0");
                    uReg.SetValue("DisableSystemTrayIcon", "1");
                    uReg.SetValue("PCFolderID", "-10000");
                    debugLog("INFO", "reset Registry ok!");
                }

                //取得同步目錄
                mySyncFolderPath = (string)uReg.GetValue("MySyncFolderPath");
                // Drops one trailing backslash, e.g. "D:\Sync\" becomes "D:\Sync".
                if (mySyncFolderPath != null)
                    if (mySyncFolderPath.EndsWith("\\"))
                        mySyncFolderPath = mySyncFolderPath.Substring(0, mySyncFolderPath.Length - 1);

                // MainSyncFolder falls back to mainSyncFolderPath when the user has no
                // MySyncFolderPath.
                if (mySyncFolderPath != null)
                    uReg.SetValue("MainSyncFolder", mySyncFolderPath);
                else
                    uReg.SetValue("MainSyncFolder", mainSyncFolderPath);
                
                
                uReg.SetValue("PCOverLimit", "");

                syncScanInterval = 30;
                
                uReg = null;
                try
                {
                    // Creates the same four folders again now that settings are loaded; existing
                    // folders are left as they are.
                    Directory.CreateDirectory(downloadTempPath);
                    Directory.CreateDirectory(uploadTempPath);
                    Directory.CreateDirectory(trunkFolderPath);
                    Directory.CreateDirectory(mirrorFolderPath);

                    debugLog("Info", "My Path: " + webStoragePath);
                    debugLog("Info", "Download Path: " + downloadTempPath);
                    debugLog("InfoR", "Upload Path: " + uploadTempPath);
                    debugLog("Info", "TrunkFolder Path: " + trunkFolderPath);
                    debugLog("Info", "mirrorFolderPath Path: " + mirrorFolderPath);
                }
                catch
                {
                    debugLog("ERROR", "Directory creation error.");
                    debugLog("ERROR", "My Path: " + webStoragePath);
                    debugLog("ERROR", "Download Path: " + downloadTempPath);
                    debugLog("ERROR", "Upload Path: " + uploadTempPath);
                    debugLog("ERROR", "TrunkFolder Path: " + trunkFolderPath);
                }

                
                try
                {                
                    // Marks the mirror root hidden and system; any error, such as a missing
                    // folder, is ignored.
                    DirectoryInfo di = new DirectoryInfo(mirrorRootFolderPath);

                    di.Attributes = FileAttributes.Hidden | FileAttributes.System;
                    di = null;
                }
                catch
                {
                }

                // AutoReset false means the sync scan fires once per Start, while the other two
                // timers repeat; none of them is started here.
                syncScanTimer = new System.Timers.Timer();
                syncScanTimer.AutoReset = false;
                syncScanTimer.Elapsed += new System.Timers.ElapsedEventHandler(syncScanTimer_Tick);
                syncScanTimer.Interval = 30000;

                backupScanTimer = new System.Timers.Timer();
                backupScanTimer.Elapsed += new System.Timers.ElapsedEventHandler(backupScanTimer_Tick);
                backupScanTimer.Interval = 30000;

                tickTimer = new System.Timers.Timer();
                tickTimer.Elapsed += new System.Timers.ElapsedEventHandler(tickTimer_Tick);
                tickTimer.Interval = 10000;

                debugLog("INFO", "Init timer ok!");
                debugLog("INFO", "SyncScanTimer interval: " + syncScanTimer.Interval.ToString());
                debugLog("INFO", "BackupScanTimer interval: " + backupScanTimer.Interval.ToString());
                debugLog("INFO", "TickTimer interval: " + tickTimer.Interval.ToString());

                languageString = new System.Collections.Hashtable();
                // The language code is lowercased and "_" turned into "-", e.g. "zh_TW" becomes
                // "zh-tw" and selects LANGUAGE\zh-tw.resx.
                userLanguage = LanguageSetCheck();
                
                string lang_file_name = userLanguage.ToLower().Replace("_", "-");
                loadString(lang_file_name);
                // Must follow loadString, because it copies wording out of languageString into the
                // MSG fields.
                replaceLanguage();
                debugLog("INFO", "Init locale ok! current locale=" + userLanguage);

                try
                {

                    // The tray patch is tried only while the stored tray flag is empty, and only
                    // on OS version 6 with minor 1 or higher.
                    if (getTrayOK() == "")
                    {
                        if (Environment.OSVersion.Version.Major == 6 && Environment.OSVersion.Version.Minor >= 1)
                        {
                            debugLog("INFO", "this is a windows 7 system");
                            RegistryKey rk = Registry.CurrentUser.OpenSubKey("Software\\Classes\\Local Settings\\Software\\Microsoft\\Windows\\CurrentVersion\\TrayNotify", true);
                            // The IconStreams registry blob is turned into a hex string so a key
                            // pattern can be searched for by text.
                            string v = ByteArrayToString((byte[])rk.GetValue("IconStreams"));
                            debugLog("INFO", "Read IconStreams ok! length =" + v.Length);

                            // The search pattern embeds the hex form of EeeStorageVersion, so it
                            // only matches the entry written for the installed version.
                            string keyStart = "7B003700500035004E0034003000520053002D004E00300053004F002D0034004F00530050002D003800370034004E002D005000300053003200520030004F00390053004E00380052007D005C004E004600480046005C004E0046004800460020004A0072006F0046006700620065006E00740072005C00" + StringToHex(EeeStorageVersion) + "5C004E006600680066004A00460043006E006100720079002E0072006B0072";


                            // A match at index 0 is not accepted; only a match further in the
                            // string triggers the patch.
                            if (v.IndexOf(keyStart) > 0)
                            {
                                debugLog("INFO", "Found WebStorage key, index = " + v.IndexOf(keyStart));
                                // Replaces one hex character at a fixed offset past the match with
                                // "2", then two characters at a second fixed offset with "36", and
                                // writes the blob back as bytes.
                                int index = v.IndexOf(keyStart) + 1057;
                                string newV = v.Substring(0, index) + "2" + v.Substring(index + 1);

                                index = newV.IndexOf(keyStart) + 2128;
                                newV = newV.Substring(0, index) + "36" + newV.Substring(index + 2);


                                byte[] bb = StringToByteArray(newV);
                                rk.SetValue("IconStreams", bb);
                                debugLog("INFO", "Save to IconStream ok!");

                                setTrayOK("1");
                            }
                            else
                            {
                                // With no match the flag stays empty, so the patch is tried again
                                // on the next start.
                                setTrayOK("");
                            }
                            rk = null;
                        }
                    }
                }
                catch (Exception exp)
                {
                    debugLog("ERROR", "system tray always on error!" + exp.Message);
                }

            }
            catch (Exception exp)
            {
                // Any unexpected error in the settings block ends the application after logging
                // the message and stack trace.
                debugLog("Error", "Form_Load: Unexpected Error. " + exp.Message + ";" + exp.StackTrace);
                debugLog("Error", "F1 load End App 2");
                Application.Exit();
            }
            #endregion

            try
            {
                // The state is reset to EMPTY before init runs.
                stateAAA = STATEAAA.EMPTY;
                
                if (commandMode)
                {
                    // In command mode the form is shrunk to 1x1 and moved above the screen top
                    // before init starts the work.
                    this.Hide();
                    try
                    {
                        FormBorderStyle = FormBorderStyle.SizableToolWindow;
                        ShowInTaskbar = false;
                        Width = 1;
                        Height = 1;
                        Refresh();
                        Top = -100;
                        Left = 1;
                    }
                    catch (Exception exp)
                    {
                        debugLog("Error", "Form_Load: Hide Error." + exp.Message + ";" + exp.StackTrace);
                    }
                    init();
                    debugLog("INFO", "Form_Load and init complete");
                }
            }
            catch (Exception exp)
            {
                debugLog("Error", "Form_Load: Unexpected Error." + exp.Message + ";" + exp.StackTrace);
            }
        }

        /// <summary>
        /// Turns pairs of hex digits into bytes, e.g. "0AFF" gives {0x0A, 0xFF}; an odd-length
        /// string makes the last Substring throw, and a non-hex pair throws FormatException.
        /// </summary>
        public byte[] StringToByteArray(string hex)
        {
            int NumberChars = hex.Length;
            byte[] bytes = new byte[NumberChars / 2];
            for (int i = 0; i < NumberChars; i += 2)
                bytes[i / 2] = Convert.ToByte(hex.Substring(i, 2), 16);
            return bytes;
        }

        /// <summary>
        /// Maps a local folder to its mirror folder by removing ":" and appending "\.awo\", e.g.
        /// "C:\Data" gives mirrorFolderPath + "\C\Data\.awo\".
        /// </summary>
        private String getMirrorFolder(String path)
        {
            String newPath = path.Replace(":", "");
            // For a path longer than MaxReplaceKeyLength, the first ReplaceKeyPreFixLength
            // characters are lowercased, encoded as UTF-16, and replaced by their CRC32 in decimal
            // followed by "_" and the rest of the path.
            if (newPath.Length > MaxReplaceKeyLength)
                newPath = Convert.ToString(CRC32.CalcCRC32Byte(Encoding.Unicode.GetBytes(newPath.Substring(0, ReplaceKeyPreFixLength).ToLower(MirrorReplaceKeyDeCulture)))) + "_" + newPath.Substring(ReplaceKeyPreFixLength);
            return mirrorFolderPath + "\\" + newPath + "\\.awo\\";
        }

        /// <summary>
        /// Deletes every file directly inside the folder whose name does not start with the current
        /// userID; subfolders are not touched and a missing folder is a no-op.
        /// </summary>
        private void deleteSingleBookMarkMirror(String path)
        {
            if (!Directory.Exists(path))
                return;
            String[] files = Directory.GetFiles(path);

            for (int i = 0; i < files.Length; i++)
            {
                if (!Path.GetFileName(files[i]).StartsWith(userID))
                    File.Delete(files[i]);
            }
        }

        /// <summary>
        /// Prunes the mirror folders for the Favorites folder, a browser's default Bookmarks folder
        /// and the first profile listed in profiles.ini; one exception ends the whole pass
        /// silently.
        /// </summary>
        private void clearBookmarkMirror(String userID)
        {
            try
            {
                if (Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Favorites)))
                    deleteSingleBookMarkMirror(getMirrorFolder(Environment.GetFolderPath(Environment.SpecialFolder.Favorites)));
                if (File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\Google\\Chrome\\User Data\\Default\\Bookmarks"))
                    deleteSingleBookMarkMirror(getMirrorFolder(Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\Google\\Chrome\\User Data\\Default\\Bookmarks")));
                String profilesPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Mozilla\\Firefox\\profiles.ini";
                IniFile profilesDat = new IniFile(profilesPath);
                // The profile path from profiles.ini uses forward slashes, so they are turned into
                // backslashes before places.sqlite is appended.
                String placeSqlite = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Mozilla\\Firefox\\"
                    + profilesDat.IniReadValue("Profile0", "Path").Replace("/", "\\") + "\\places.sqlite";
                if (File.Exists(placeSqlite))
                    deleteSingleBookMarkMirror(getMirrorFolder(Path.GetDirectoryName(placeSqlite)));
            }
            catch
            {

            }
        }
        /// <summary>
        /// Each message field gets "" when its key is missing, because replaceLanguage_GetWording
        /// swallows the error.
        /// </summary>
        private void replaceLanguage()
        {
            MSG1 = replaceLanguage_GetWording("starting_schedule_backup_now");
            MSG2 = replaceLanguage_GetWording("schedule_backup_completed");
            
            MSG3 = replaceLanguage_GetWording("your_backup_hasn’t_happen_for_xx_days");
            MSG4 = replaceLanguage_GetWording("bigpacker_uploading_completed");
            MSG5 = replaceLanguage_GetWording("bigpacker_is_failed_to_deliver_the_package");
            MSG6 = replaceLanguage_GetWording("synced_from_cloud");
            MSG7 = replaceLanguage_GetWording("synced_to_cloud");
            MSG8 = replaceLanguage_GetWording("Form_BackupSetup_Fail_2_TransparentRichTextBox_Msg1");
            MSG9 = replaceLanguage_GetWording("Msg_NS_Status226");
            MSG10 = replaceLanguage_GetWording("Msg_SpaceOver");
            MSG11 = replaceLanguage_GetWording("we_are_unable_to_find_mysyncfolder");
            MSG12 = replaceLanguage_GetWording("Form_remind_verification_welcome_title");
            MSG_Normal_CurrentPackage = replaceLanguage_GetWording("Normal_CurrentPackage");
            MSG_Normal_CurrentPackage1 = replaceLanguage_GetWording("Normal_CurrentPackage1");
            MSG_Normal_CurrentPackage2 = replaceLanguage_GetWording("Normal_CurrentPackage2");
        }

        private string replaceLanguage_GetWording(string key)
        {
            string wording = "";
            try
            {
                // A missing key gives null from the Hashtable, so ToString throws and the error is
                // logged instead.
                wording = languageString[key].ToString();
            }
            catch (Exception exp)
            {
                debugLog("ERROR", "replaceLanguage_GetWording " + key + " error, message = " + exp.Message);
            }
            return wording;
        }

        private void loadString(string language)
        {
            try
            {
                // Falls back to en-us when the requested language file does not exist.
                if (!File.Exists(programPath + "\\LANGUAGE\\" + language + ".resx"))
                    language = "en-us";
                ResXResourceReader rrcwd = new ResXResourceReader(programPath + "\\LANGUAGE\\" + language + ".resx");
                foreach (DictionaryEntry keyVal in rrcwd)
                {
                    // Hashtable.Add throws on a key already present, which stops loading at that
                    // entry but keeps the keys added before it.
                    languageString.Add(((string)keyVal.Key).Trim(), ((string)keyVal.Value).Trim());
                }
            }
            catch (Exception exp)
            {
                debugLog("ERROR", "program error, message = " + exp.Message + ", stack trace = " + exp.StackTrace);
            }
        }

        /// <summary>
        /// Registers one synced folder only when CheckFSW returns false; its data goes into the
        /// parallel arrays at index specialFolderListCount, which is incremented at the end
        /// together with adding the watcher to sfsw.
        /// </summary>
        private void addSpecialFolder(string localPath, string name, string FolderID, string inUserId, string inPrivilege, bool IsBulletin, long FileSizeLimit, string ExtLimit, string UnSyncFolder)
        {
            debugLog("INFO", "addSpecialFolder Path:" + localPath);
            
            if (sfsw == null)
                sfsw = new List<FileSystemWatcher>();
            if (CheckFSW(localPath) == false)
            {
                specialFolderLocalPathList[specialFolderListCount] = localPath;
                specialFolderDisplayList[specialFolderListCount] = name;
                specialFolderIDList[specialFolderListCount] = FolderID.Trim();
                specialFolderUserIDList[specialFolderListCount] = inUserId.Trim();
                specialFolderLastChangeSeq[specialFolderListCount] = "";
                specialFolderPrivilegeList[specialFolderListCount] = inPrivilege;
                specialFolderFileSizeLimitList[specialFolderListCount] = FileSizeLimit;
                specialFolderExtList[specialFolderListCount] = ExtLimit;
                specialFolderUnSyncList[specialFolderListCount] = UnSyncFolder;
                // A path with no presentation value yet gets "0".
                if (getPresentation(localPath, false) == "")
                {
                    setPresentation(localPath, "0", false);
                }

                //Watch local file event
                sfsw_CH = new FileSystemWatcher();
                // Sets a 64 KB internal buffer so bursts of file events are less likely to
                // overflow it.
                sfsw_CH.InternalBufferSize = 65536;

                // An existing file is watched through its parent folder with a file-name filter
                // and no subfolders; any other path is created if missing and watched recursively.
                if (File.Exists(localPath))
                {
                    sfsw_CH.IncludeSubdirectories = false;
                    sfsw_CH.Path = Path.GetDirectoryName(localPath);
                    sfsw_CH.Filter = Path.GetFileName(localPath);
                }
                else
                {
                    if (!Directory.Exists(localPath))
                    {
                        Directory.CreateDirectory(localPath);
                    }
                    sfsw_CH.IncludeSubdirectories = true;
                    sfsw_CH.Path = localPath;

                }
                // The unsync rules are loaded from the registry once, on the first call, as
                // lowercased value names used as Hashtable keys.
                if (SelectiveSyncRule == null)
                {
                    SelectiveSyncRule = new Hashtable();
                    RegistryKey MyForms = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupRule\\UnSyncRule"));
                    string[] Datas = MyForms.GetValueNames();
                    if (Datas != null)
                    {
                        if (Datas.Length > 0)
                        {
                            for (int ii = 0; ii < Datas.Length; ii++)
                            {
                                string tmpRecord = "";
                                tmpRecord = (string)Datas[ii].ToLower(CultureInfo.CurrentCulture);
                                SelectiveSyncRule.Add(tmpRecord, "");
                            }
                        }
                    }
                    MyForms.Close();
                    MyForms = null;
                }

                // Team unsync rules are loaded the same way, once, from their own registry key.
                if (SelectiveTeamRule == null)
                {
                    SelectiveTeamRule = new Hashtable();
                    RegistryKey MyForms = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupRule\\UnSyncTeamRule"));
                    string[] Datas = MyForms.GetValueNames();
                    if (Datas != null)
                    {
                        if (Datas.Length > 0)
                        {
                            for (int ii = 0; ii < Datas.Length; ii++)
                            {
                                string tmpRecord = "";
                                tmpRecord = (string)Datas[ii].ToLower(CultureInfo.CurrentCulture);
                                SelectiveTeamRule.Add(tmpRecord, "");
                            }
                        }
                    }
                    MyForms.Close();
                    MyForms = null;
                }

                bool fswKeepFlag, fswReadFlag, fswDeleteFlag, fswCreateFlag,
                    fswKeepFlagP, fswReadFlagP, fswWriteFlagP, fswDeleteFlagP;
                // All flags start true, so a privilege string of one character or less, or a
                // folder owned by the current user (case-insensitive), gets full rights.
                fswKeepFlag = true; fswReadFlag = true; fswDeleteFlag = true; fswCreateFlag = true;
                fswKeepFlagP = true; fswReadFlagP = true; fswWriteFlagP = true; fswDeleteFlagP = true;
                if (inPrivilege.Length > 1)
                {
                    try
                    {
                        if (inUserId.ToLower() == userID.ToLower())
                        {
                        }
                        else
                        {
                            // The first hex digit is turned into four bits, left-padded: e.g. "6"
                            // gives "0110", so create is false, read and keep true, delete false.
                            string bits = Convert.ToString(Convert.ToInt64(inPrivilege.Substring(0, 1).ToUpper(), 16), 2);
                            for (; bits.Length < 4; bits = "0" + bits) { }
                            if (bits.Substring(0, 1) == "0") fswCreateFlag = false;
                            if (bits.Substring(1, 1) == "0") fswReadFlag = false;
                            if (bits.Substring(2, 1) == "0") fswKeepFlag = false;
                            if (bits.Substring(3, 1) == "0") fswDeleteFlag = false;

                            //protect the parent folder
                            string parentBits = Convert.ToString(Convert.ToInt64(inPrivilege.Substring(1, 1).ToUpper(), 16), 2);
                            for (; parentBits.Length < 4; parentBits = "0" + parentBits) { }
                            if (parentBits.Substring(0, 1) == "0") fswKeepFlagP = false;
                            if (parentBits.Substring(1, 1) == "0") fswReadFlagP = false;
                            if (parentBits.Substring(2, 1) == "0") fswWriteFlagP = false;
                            if (parentBits.Substring(3, 1) == "0") fswDeleteFlagP = false;
                        }
                    }
                    catch { debugLog("INFO", "addSpecialFolder error in inPrivilege:" + inPrivilege + " Path:" + localPath); }
                }
                if (Directory.Exists(localPath))
                {
                    if (IsBulletin)
                    {
                        Folder.SetFolderIcon(localPath, programPath + "\\ICON\\IsBulletin.ico");
                    }
                    else
                    {
                        // Privilege "44" marks the folder read-only and gives it the read-only
                        // icon; any other value resets the attributes to Normal and clears the
                        // icon.
                        if (inPrivilege != "44")
                        {
                            DirectoryInfo DirInfo = new DirectoryInfo(localPath);
                            DirInfo.Attributes = FileAttributes.Normal;
                            DirInfo = null;

                            Folder.ClearFolderIcon(localPath);
                        }
                        else
                        {
                            DirectoryInfo DirInfo = new DirectoryInfo(localPath);
                            DirInfo.Attributes = FileAttributes.ReadOnly;
                            DirInfo = null;

                            Folder.SetFolderIcon(localPath, programPath + "\\ICON\\read_only.ico");
                        }
                    }
                }

                // Each event gets the normal handler when any matching flag allows it; otherwise
                // fsw_ReadOnlyItemEventHandler handles it. For a non-owned "44" folder ("0100":
                // create, keep and delete false) all four events go to the read-only handler.
                if (fswCreateFlag || fswKeepFlag)
                    sfsw_CH.Created += new FileSystemEventHandler(fsw_Created);
                else
                    sfsw_CH.Created += new FileSystemEventHandler(fsw_ReadOnlyItemEventHandler);

                if (fswCreateFlag || fswKeepFlag || fswDeleteFlag)
                    sfsw_CH.Changed += new FileSystemEventHandler(fsw_Changed);
                else
                    sfsw_CH.Changed += new FileSystemEventHandler(fsw_ReadOnlyItemEventHandler);

                if (fswDeleteFlag || fswKeepFlag || fswCreateFlag)
                    sfsw_CH.Renamed += new RenamedEventHandler(fsw_Renamed);
                else
                    sfsw_CH.Renamed += new RenamedEventHandler(fsw_ReadOnlyItemEventHandler);

                if (fswDeleteFlag)
                    sfsw_CH.Deleted += new FileSystemEventHandler(fsw_Deleted);
                else
                    sfsw_CH.Deleted += new FileSystemEventHandler(fsw_ReadOnlyItemEventHandler);
                sfsw_CH.Filter = "*";

                sfsw_CH.NotifyFilter = NotifyFilters.FileName | NotifyFilters.DirectoryName | NotifyFilters.Attributes
                    | NotifyFilters.Size | NotifyFilters.LastWrite | NotifyFilters.LastAccess | NotifyFilters.CreationTime;

                // Events start flowing only after every handler and filter is set.
                sfsw_CH.EnableRaisingEvents = true;

                specialFolderListCount++;
                sfsw.Add(sfsw_CH);
                debugLog("INFO", "Add a Special sync folder ok:" + name + ", local path =" + localPath);
            }
            
        }


        /// <summary>
        /// Returns the second bit of the first hex digit, e.g. "C" ("1100") gives true; a non-hex
        /// first character throws.
        /// </summary>
        private bool isReadFromPrivilegeString(string inPrivilege)
        {
            string bits = Convert.ToString(Convert.ToInt64(inPrivilege.Substring(0, 1).ToUpper(), 16), 2);
            for (; bits.Length < 4; bits = "0" + bits) { }
            if (bits.Substring(1, 1) == "1") return true;
            else return false;
        }
        /// <summary>
        /// Returns the third bit of the first hex digit, e.g. "C" ("1100") gives false.
        /// </summary>
        private bool isWriteFromPrivilegeString(string inPrivilege)
        {
            string bits = Convert.ToString(Convert.ToInt64(inPrivilege.Substring(0, 1).ToUpper(), 16), 2);
            for (; bits.Length < 4; bits = "0" + bits) { }
            if (bits.Substring(2, 1) == "1") return true;
            else return false;
        }
        /// <summary>
        /// Returns the fourth bit of the first hex digit, e.g. "5" ("0101") gives true.
        /// </summary>
        private bool isDeleteFromPrivilegeString(string inPrivilege)
        {
            string bits = Convert.ToString(Convert.ToInt64(inPrivilege.Substring(0, 1).ToUpper(), 16), 2);
            for (; bits.Length < 4; bits = "0" + bits) { }
            if (bits.Substring(3, 1) == "1") return true;
            else return false;
        }
        /// <summary>
        /// True exactly when the first digit is 8 to F, i.e. its top bit is set; unlike the bit
        /// helpers, a non-hex character returns false instead of throwing.
        /// </summary>
        private bool isCreateFromPrivilegeString(string inPrivilege)
        {
            string first = inPrivilege.Substring(0, 1).ToUpper();
            if (first == "8" || first == "9" || first == "A" || first == "B" || first == "C" || first == "D" || first == "E" || first == "F") return true;
            else return false;
        }
        #endregion



    }
}
