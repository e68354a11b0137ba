/*
 * Keeps the per-user sync and backup settings and status in the current-user registry, and runs
 * the two timer ticks that act on them. Nearly every getter and setter opens its key through
 * Reg_GetCurrentUser. That call creates a missing key and returns null on failure, so a failed
 * open turns into an exception that the caller's empty catch swallows, leaving "" or null.
 * syncScanTimer_Tick and backupScanTimer_Tick reread these flags each time they fire, call
 * syncProcess1 to sync or scan, and report results through sendBubbleMessage. Most values sit
 * under the signed-in user's BackupSetting or Stat subkey, so userID must be set before they are
 * read or written.
 */
using System;
using System.Text;
using System.Diagnostics;
using Microsoft.Win32;
using System.Security.Cryptography;
using System.Management;
using System.Web;
using System.Windows.Forms;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Net.NetworkInformation;
using System.Security.Permissions;
using System.Security.Principal;
using System.Data;


using RalvoRio.Lorravel;
using Obsaza.Utility;

namespace RalvoRio
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Stores the TrayOK string in the user's BackupSetting key; any failure is dropped
        /// silently.
        /// </summary>
        private void setTrayOK(string value)
        {
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                prodbackupview.SetValue("TrayOK", value);
                prodbackupview = null;
            }
            catch { }
        }

        /// <summary>
        /// Gives "" when TrayOK is missing or the key cannot be opened, so callers can compare
        /// strings without a null check.
        /// </summary>
        private string getTrayOK()
        {
            string value = "";
            try
            {
                RegistryKey _key = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"));
                value = (string)_key.GetValue("TrayOK");
                _key = null;
                if (value == null) value = "";
                return value;
            }
            catch
            {
                return value;
            }
        }
        /// <summary>
        /// Stores serviceGatewayURL under the product root key rather than under the per-user
        /// BackupSetting subkey.
        /// </summary>
        private void setServiceGateway(string value)
        {
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                prodbackupview.SetValue("serviceGatewayURL", value);
                prodbackupview = null;
            }
            catch { }
        }
        /// <summary>
        /// An empty token is stored as-is so it reads back as ""; any other token goes through
        /// enc.StringEncrypt first.
        /// </summary>
        private void setToken(string token)
        {
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                if (token == "")
                    prodbackupview.SetValue("Token", "");
                else
                    prodbackupview.SetValue("Token", enc.StringEncrypt(token));
                prodbackupview = null;
            }
            catch { }
        }

        /// <summary>
        /// With isDecode the stored text goes through enc.StringDecrypt, undoing setToken; without
        /// it the raw stored text comes back. A missing value without decoding yields null, and any
        /// exception leaves "".
        /// </summary>
        private string getToken(bool isDecode)
        {
            string value = "";
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"));
                if (isDecode)
                    value = enc.StringDecrypt((string)prodbackupview.GetValue("Token"));
                else
                    value = (string)prodbackupview.GetValue("Token");
                prodbackupview = null;
            }
            catch { }
            return value;
        }

        /// <summary>
        /// SyncOnly is read from the product root key, not from the per-user BackupSetting subkey
        /// the neighbouring getters use; null when it is missing.
        /// </summary>
        private string getSyncOnly()
        {
            string value = "";
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\"));
                value = (string)prodbackupview.GetValue("SyncOnly");
                prodbackupview.Close();
                prodbackupview = null;              
            }
            catch { }
            return value;
        }

        /// <summary>
        /// Null when absent; syncScanTimer_Tick treats "1" as a one-time request and writes "0"
        /// back through setDBNeedReload before acting on it.
        /// </summary>
        private string getDBNeedReload()
        {
            string value = "";
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"));
                value = (string)prodbackupview.GetValue("DBNeedReload");
                prodbackupview = null;
            }
            catch { }
            return value;
        }

        /// <summary>
        /// Returns GetStat from BackupSetting, null when it is missing.
        /// </summary>
        private string getGetStat()
        {
            string value = "";
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"));
                value = (string)prodbackupview.GetValue("GetStat");
                prodbackupview = null;
            }
            catch { }
            return value;
        }
        /// <summary>
        /// Reads any named BackupSetting value. The ticks pass "DisableSyncAutomation" and
        /// "DisableBackupAutomation": "1" selects manual or scheduled behaviour, and anything else,
        /// null included, means automatic.
        /// </summary>
        private string getAutomation(string type)
        {
            string value = "";
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"));
                value = (string)prodbackupview.GetValue(type);
                prodbackupview = null;
            }
            catch { }
            return value;
        }
        /// <summary>
        /// Writes AWSEnable as "0" or "1". This is a different value from BackupEnable, which
        /// setRealBackEnable writes and backupScanTimer_Tick checks.
        /// </summary>
        private void setBackupEnable(bool enabled)
        {
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                if (enabled == false)
                    prodbackupview.SetValue("AWSEnable", "0");
                else
                    prodbackupview.SetValue("AWSEnable", "1");
                prodbackupview = null;
            }
            catch { }
        }
        /// <summary>
        /// Writes OldAWSEnable as "0" or "1" in BackupSetting.
        /// </summary>
        private void setOldAWSServiceEnable(bool enabled)
        {
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                if (enabled == false)
                    prodbackupview.SetValue("OldAWSEnable", "0");
                else
                    prodbackupview.SetValue("OldAWSEnable", "1");
                prodbackupview = null;
            }
            catch { }
        }

        /// <summary>
        /// Unlike getBackupSettingValue, a missing OldAWSEnable comes back as null, not "".
        /// </summary>
        private string getOldAWSEnablee()
        {
            string value = "";
            RegistryKey registryKey;
            try
            {
                registryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"));
                value = (string)registryKey.GetValue("OldAWSEnable");
            }
            catch { }
            registryKey = null;
            return value;
        }

        /// <summary>
        /// Returns AWSEnable, null when it has never been written.
        /// </summary>
        private string getBackupEnable()
        {
            string value = "";
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"));
                value = (string)prodbackupview.GetValue("AWSEnable");
                prodbackupview = null;
            }
            catch { }
            return value;
        }

        /// <summary>
        /// Only the exact string "1" gives true; a missing value, any other text or an unopenable
        /// key all give false.
        /// </summary>
        private bool getRealBackEnable()
        {
            bool isOn = false;
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"));
                string value = (string)prodbackupview.GetValue("BackupEnable");
                if (value != null)
                {
                    if (value == "1")
                        isOn = true;
                }
                prodbackupview.Close();
                prodbackupview = null;
            }
            catch { }
            return isOn;
        }

        /// <summary>
        /// Writes BackupEnable as "0" or "1", the flag getRealBackEnable reads and the backup tick
        /// requires.
        /// </summary>
        private void setRealBackEnable(bool enabled)
        {
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                if (enabled == false)
                    prodbackupview.SetValue("BackupEnable", "0");
                else
                    prodbackupview.SetValue("BackupEnable", "1");
                prodbackupview.Close();
                prodbackupview = null;
            }
            catch { }
        }

        /// <summary>
        /// The sync tick compares this with "1" to skip sync; null means unset, which counts as
        /// sync allowed.
        /// </summary>
        private string getDisableSync()
        {
            string value = "";
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"));
                value = (string)prodbackupview.GetValue("DisableSync");
                prodbackupview.Close();
                prodbackupview = null;             
            }
            catch { }
            return value;
        }

        /// <summary>
        /// Returns NoNeedWin7ShortCut, null when missing.
        /// </summary>
        private string getNoNeedWin7ShortCut()
        {
            string value = "";
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"));
                value = (string)prodbackupview.GetValue("NoNeedWin7ShortCut");
                prodbackupview.Close();
                prodbackupview = null;
            }
            catch { }
            return value;
        }

        /// <summary>
        /// Stores DisableSync exactly as given; getDisableSync callers only treat "1" as off.
        /// </summary>
        private void setDisableSync(string value)
        {
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                prodbackupview.SetValue("DisableSync", value);
                prodbackupview.Close();
                prodbackupview = null;
            }
            catch { }
        }

        /// <summary>
        /// Stat values such as ProcessedFiles and TotalFiles live in a separate Stat subkey beside
        /// BackupSetting.
        /// </summary>
        private string getStatus(string name)
        {
            string value = "";
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "Stat"));
                value = (string)prodbackupview.GetValue(name);
                prodbackupview.Close();
                prodbackupview = null;
            }
            catch { }
            return value;
        }

        /// <summary>
        /// Returns HasBackupNowItem, null when missing.
        /// </summary>
        private string getHasBackupNowItem()
        {
            string value = "";
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"));
                value = (string)prodbackupview.GetValue("HasBackupNowItem");
                prodbackupview.Close();
                prodbackupview = null;
            }
            catch { }
            return value;
        }

        /// <summary>
        /// Turns a missing value into "", so callers such as the popup checks can compare with "1"
        /// or test IsNullOrEmpty without guarding for null.
        /// </summary>
        private string getBackupSettingValue(string name)
        {
            string value = "";
            RegistryKey prodbackupview;
            try
            {
                prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"));
                value = (string)prodbackupview.GetValue(name);
                prodbackupview.Close();
            }
            catch { }
            prodbackupview = null;
            if (value == null) value = "";
            return value;
        }
        /// <summary>
        /// Writes any named string into BackupSetting; failures are dropped.
        /// </summary>
        private void setBackupSettingValue(string name,string value)
        {
            RegistryKey prodbackupview;
            try
            {
                prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                prodbackupview.SetValue(name, value);
                prodbackupview.Close();
            }
            catch { }
            prodbackupview = null;
        }

        /// <summary>
        /// Stores LocalFileSystemChange in BackupSetting.
        /// </summary>
        private void setLocalFileSystemChangeFlag(string value)
        {
            RegistryKey prodbackupview;
            try
            {
                prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                prodbackupview.SetValue("LocalFileSystemChange", value);
                prodbackupview.Close();
            }
            catch { }
            prodbackupview = null;
        }            

        /// <summary>
        /// Unlike getBackupSettingValue this keeps null for a missing value. backupScanTimer_Tick
        /// relies on that null to see that NoBackupCountDown has never been seeded.
        /// </summary>
        private string getStatValue(string name)
        {
            string value = "";
            RegistryKey prodbackupview;
            try
            {
                prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "Stat"));
                value = (string)prodbackupview.GetValue(name);
                prodbackupview.Close();
            }
            catch { }
            prodbackupview = null;
            return value;
        }
        /// <summary>
        /// Writes any named string into the Stat subkey; failures are dropped.
        /// </summary>
        private void setStatValue(string name,string value)
        {
            RegistryKey prodbackupview;
            try
            {
                prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "Stat"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                prodbackupview.SetValue(name, value);
                prodbackupview.Close();
            }
            catch { }
            prodbackupview = null;
        }


        /// <summary>
        /// CreateSubKey opens the key or creates it when absent, so reads of a key never written
        /// see missing values rather than a missing key. On failure the error is logged and null is
        /// returned, and the caller's next member access then throws into its own catch. This
        /// overload always asks for read-write subtree access.
        /// </summary>
        private RegistryKey Reg_GetCurrentUser(string regPath)
        {
            RegistryKey regKey = null;
            try
            {
                // Named without a trailing '\', as Windows names it: Mono keeps "key\" apart from "key".
                regKey = Registry.CurrentUser.CreateSubKey(regPath.TrimEnd('\\'), RegistryKeyPermissionCheck.ReadWriteSubTree);
            }
            catch (Exception ex)
            {
                debugLog("INFO", "Reg_GetCurrentUser1 error:" + ex.Message);
            }
            return regKey;
        }

        /// <summary>
        /// Same as the overload above, but with the caller's permission check; these setters pass
        /// ReadWriteSubTree.
        /// </summary>
        private RegistryKey Reg_GetCurrentUser(string regPath, RegistryKeyPermissionCheck RegistryKeyPermission)
        {
            RegistryKey regKey = null;
            try
            {
                regKey = Registry.CurrentUser.CreateSubKey(regPath.TrimEnd('\\'), RegistryKeyPermission);
            }
            catch (Exception ex)
            {
                debugLog("INFO", "Reg_GetCurrentUser2 error:" + ex.Message);
            }
            return regKey;
        }

        /// <summary>
        /// Reads the MySyncFolder value of the user's ChangeSeq subkey; null when it was never
        /// written, "" when the key cannot be read.
        /// </summary>
        private string readChangeSeq()
        {
            string seq = "";
            try
            {
                RegistryKey _key = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "ChangeSeq"));           
                seq = (string)_key.GetValue("MySyncFolder");
                _key.Close();
                _key = null;  
            }
            catch (Exception)
            {
                seq = "";
            }
            return seq;
        }

        /// <summary>
        /// Runs one sync cycle: it pulls changes from the server, adapts the next interval and
        /// sometimes forces a full local scan. local_Scan_Sec_count and
        /// Server_Scan_OnLine_Sec_count add up elapsed seconds across ticks and decide when that
        /// full scan happens.
        /// </summary>
        private void syncScanTimer_Tick(object sender, System.Timers.ElapsedEventArgs e)
        {
            string NowChangeSeq = readChangeSeq();
            bool needSyncServerScanChanged = false;

            // Runs on every tick, even one that is skipped below because another tick is still
            // running.
            checkMainSyncFolderExist();

            // System.Timers.Timer raises Elapsed on pool threads, so a slow cycle could overlap
            // the next one; this flag makes a second tick log and skip instead.
            if (syncScanTimerIsOP)
            {
                debugLog("INFO", "syncScanTimer_Tick other syncScanTimer_Tick running, pass this tick");
            }
            else
            {
                // With AutoReset off and the timer stopped, no further Elapsed fires until the end
                // of this method starts it again, so a long cycle is not cut into by the next
                // interval.
                syncScanTimer.AutoReset = false;
                syncScanTimerIsOP = true;
                syncScanTimer.Enabled = false;
                syncScanTimer.Stop();

                try
                {
                    // Sync runs only with a valid sign-in token, backup enabled in settings, and
                    // DisableSync not set to "1".
                    if (stateAAA == STATEAAA.VALID_TOKEN && setting_backupEnable == "1" && getDisableSync() != "1")
                    {
                        initBulkProcess(handleAAA, syncProcess1);

                        bool needScanLocalFile = false;                   
                        // Automatic mode scans on every tick. With automation off, only a pending
                        // DBNeedReload request triggers a scan, and the flag is cleared first so
                        // the request is served once.
                        if (getAutomation("DisableSyncAutomation") != "1")
                        {
                            needScanLocalFile = true;                      
                        }
                        else if (getDBNeedReload() == "1") {
                            setDBNeedReload("0");
                            needScanLocalFile = true;
                        }

                        if (needScanLocalFile)
                        {
                            debugLog("INFO", "syncScanTimer_Tick 1 syncFromServer");
                            // Adds the current interval in seconds; for example, an Interval of
                            // 30000 ms adds 30.
                            local_Scan_Sec_count += (long)((double)syncScanTimer.Interval / 1000.0);
                              

                            // Cleared before the call so it reports only what this syncFromServer
                            // run flagged. On that error the online counter restarts from zero;
                            // otherwise it grows by the interval, like the local counter.
                            OBPD.getAllChangeSeq999ERR = false;
                            syncProcess1.syncFromServer(true);
                            debugLog("INFO", "getAllChangeSeq999ERR :" + OBPD.getAllChangeSeq999ERR);
                            if (OBPD.getAllChangeSeq999ERR)
                            {
                                Server_Scan_OnLine_Sec_count = 0;
                            }
                            else {
                                Server_Scan_OnLine_Sec_count += (long)((double)syncScanTimer.Interval / 1000.0);
                            }

                            // Ends up as the smaller of the two maxima, so local 600 and server
                            // 300 give 300; it caps the back-off below.
                            long maxTeak = 300;
                            if (local_Scan_Sec_Max > Server_Scan_OnLine_Sec_Max) {
                                maxTeak = Server_Scan_OnLine_Sec_Max;
                            } else {
                                maxTeak = local_Scan_Sec_Max;
                            }   

                            debugLog("INFO", "lastChangeSeq:'" + syncProcess1.lastChangeSeq + "'");
                            // An empty lastChangeSeq means no server sync has succeeded yet. The
                            // interval then doubles each tick, 30, 60, 120, 240, until it is held
                            // at maxTeak, and needSyncServerScanChanged stops the registry value
                            // from resetting it at the end of the tick.
                            if (syncProcess1.lastChangeSeq == "")
                            {
                                // 沒有跟伺服器端同步過
                            
                                needSyncServerScanChanged = true;
                                // 失敗加時
                                syncScanInterval *= 2;
                                if (syncScanInterval >= maxTeak)
                                {
                                    syncScanInterval = maxTeak;
                                }
                                syncScanTimer.Interval = syncScanInterval * 1000.0;                       
                            }
                            else {
                                // After a successful server sync the interval drops back to 30
                                // seconds; the registry value may replace it further down.
                                needSyncServerScanChanged = false;
                                // 成功掃描要改回來
                                syncScanInterval = 30;
                                syncScanTimer.Interval = syncScanInterval * 1000.0;
                            }
                            debugLog("INFO", " next syncScanInterval:'" + syncScanInterval + "'");

                            bool fourAaasdf = false;
                            // Events recorded while offline trigger a full local scan once both
                            // counters have passed Server_Scan_OnLine_Sec_Max. With a maximum of
                            // 300 and a 30-second interval, both counters from zero reach 330 and
                            // pass it at the eleventh tick; the offline count and both counters
                            // then restart from zero.
                            if (OBPD.EventInOffLine > 0)
                            {
                                // 離線有事件
                                if (Server_Scan_OnLine_Sec_count > Server_Scan_OnLine_Sec_Max && local_Scan_Sec_count > Server_Scan_OnLine_Sec_Max)
                                {
                                    debugLog("INFO", "OnLine sec:" + Server_Scan_OnLine_Sec_count + ",and had upload err. start scan local file!!");
                                    // 線上時間很久過 需資料上傳時間
                                    // 有上傳問題，啟動本地掃描
                                    OBPD.EventInOffLine = 0;
                                    local_Scan_Sec_count = 0;
                                    Server_Scan_OnLine_Sec_count = 0;
                                    resetMySyncFolderChangeSeq();
                                    syncProcess1.scanSyncFolders(false);
                                    fourAaasdf = true;
                                }
                            }

                            // If the offline rescan just ran, the periodic scan is skipped for
                            // this tick. Otherwise a full scan runs whenever local_Scan_Sec_count
                            // reaches local_Scan_Sec_Max, and only that path sets
                            // isInitSyncScanCompleted.
                            if (fourAaasdf)
                            {
                                local_Scan_Sec_count = 0;
                            }
                            else {
                                if (local_Scan_Sec_count >= local_Scan_Sec_Max)
                                {
                                    debugLog("INFO", "local file scan. sec:" + local_Scan_Sec_count );
                                    local_Scan_Sec_count = 0;
                                    resetMySyncFolderChangeSeq();
                                    syncProcess1.scanSyncFolders(false);                              
                                    isInitSyncScanCompleted = true;
                                }
                            }

                        }
                        // Cleared once the cycle ends, whether or not the scans above ran.
                        syncProcess1.lasterror = "";
                    
                        string popupMessages = "";
                        // The counts are used up here. If both are non-zero, the download message
                        // replaces the upload one, so each tick sends at most one popup.
                        if (syncProcess1.scanMainSyncUploadFileCount > 0)
                        {
                            popupMessages = MSG7.Replace("%value%", System.Convert.ToString(syncProcess1.scanMainSyncUploadFileCount));
                            syncProcess1.scanMainSyncUploadFileCount = 0;
                        }
                        if (syncProcess1.scanMainSyncDownloadFileCount > 0)
                        {
                            popupMessages = MSG6.Replace("%value%", System.Convert.ToString(syncProcess1.scanMainSyncDownloadFileCount));
                            syncProcess1.scanMainSyncDownloadFileCount = 0;
                        }

                        // Skipped when the user hides sync folder popups; the counts were already
                        // zeroed, so they do not pile up.
                        if (popupMessages != "")
                            if (getBackupSettingValue("HideMySyncFolderPopUP") != "1")
                                sendBubbleMessage(popupMessages);
                    }
                }
                catch { }
            }
            try
            {
                // In automatic mode, and when no back-off is in force, the interval is reloaded
                // from SyncScanInterval in seconds, so "45" gives 45000 ms; missing, non-numeric,
                // zero or negative values give 30.
                if (getAutomation("DisableSyncAutomation") != "1")
                {
                    try
                    {                       
                        if (needSyncServerScanChanged == false)
                        {
                            RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"));
                            if ((string)prodbackupview.GetValue("SyncScanInterval") == null)
                                syncScanInterval = 30;
                            else
                            {
                                try
                                {
                                    syncScanInterval = System.Convert.ToInt32((string)prodbackupview.GetValue("SyncScanInterval"));
                                }
                                catch
                                {
                                    syncScanInterval = 30;
                                }
                            }
                            prodbackupview.Close();
                            prodbackupview = null;
                            if (syncScanInterval <= 0)
                                syncScanInterval = 30;
                            syncScanTimer.Interval = syncScanInterval * 1000.0;
                        }
                    }
                    catch (Exception ex)
                    {
                        debugLog("INFO", "syncScanTimer_Tick set Interval error:" + ex.Message);
                    }
                    syncScanTimer.Enabled = true;
                    syncScanTimer.Start();
                    syncScanTimerIsOP = false;
                }
                else
                {
                    syncScanTimer.Stop();
                    syncScanTimer.Enabled = false;
                    syncScanTimerIsOP = false;
                }
            }
            catch (Exception ex)
            {
                debugLog("INFO", "syncScanTimer_Tick error:" + ex.Message);                
            }
            finally
            {
                // Runs however the block above ended, so the busy flag is cleared even when
                // reading the interval throws.
                syncScanTimer.Enabled = true;
                syncScanTimer.Start();
                syncScanTimerIsOP = false;
            }
        }

        /// <summary>
        /// Runs once per tick with the timer disabled while it works. It first keeps a no-backup
        /// countdown in the Stat key, then runs a daily or scheduled backup scan.
        /// </summary>
        private void backupScanTimer_Tick(object sender, System.Timers.ElapsedEventArgs e)
        {
            backupScanTimer.Enabled = false;
            try
            {
                syncProcess1.scanBackupRuleExist();

                // A null means the countdown has never been stored; "-1" marks it as idle.
                if (getStatValue("NoBackupCountDown") == null)
                    setStatValue("NoBackupCountDown", "-1");
                // The countdown starts only when files remain unprocessed and no backup event or
                // scan is running. It starts from ShowBackupPopUP_NoBackupInterval, or from 604800
                // when that setting is empty.
                if (getStatValue("NoBackupCountDown") == "-1" && // not starting count down
                    getStatValue("ProcessedFiles") != getStatValue("TotalFiles") && // 還有檔案未備份
                    getStatValue("BackupEventStatus") == "0" && // not throw events to scan
                    getStatValue("BackupScanStatus") == "0" // not starting scan
                    )
                {
                    if (!string.IsNullOrEmpty(getBackupSettingValue("ShowBackupPopUP_NoBackupInterval")))
                        setStatValue("NoBackupCountDown", getBackupSettingValue("ShowBackupPopUP_NoBackupInterval"));
                    else
                        setStatValue("NoBackupCountDown", "604800"); // 7 days
                }
                // Once processed equals total and nothing is running, an active countdown is
                // cancelled back to "-1".
                if (getStatValue("NoBackupCountDown") != "-1" && getStatValue("ProcessedFiles") == getStatValue("TotalFiles") &&
                    getStatValue("BackupEventStatus") == "0" && getStatValue("BackupScanStatus") == "0")
                    setStatValue("NoBackupCountDown", "-1"); // clean counting down if all files are concerned or protected

                // Unparsable text becomes -1, so neither branch below acts on it.
                int countDown = -1;
                try
                {
                    countDown = System.Convert.ToInt32(getStatValue("NoBackupCountDown"));
                }
                catch
                {
                    countDown = -1;
                }
                // At zero the reminder popup shows the interval in whole days, so 604800 / 86400 =
                // 7 and 259200 / 86400 = 3, and the countdown goes idle. Above zero it drops by
                // one per tick.
                if (countDown == 0)
                {
                    if (getBackupSettingValue("HideBackupPopUP_NoBackup") != "1")
                    {
                        int backupIntervalSecs;
                        if (!int.TryParse(getBackupSettingValue("ShowBackupPopUP_NoBackupInterval"), out backupIntervalSecs))
                            backupIntervalSecs = 604800; // 7 days
                        sendBubbleMessage(MSG3.Replace("%value1%", System.Convert.ToString(backupIntervalSecs / 86400)));
                    }
                    setStatValue("NoBackupCountDown", "-1");
                }
                else if (countDown > 0)
                {
                    setStatValue("NoBackupCountDown", System.Convert.ToString(--countDown));
                }

                // Backup runs only with a valid token, backup enabled in settings and BackupEnable
                // set to "1".
                if (stateAAA == STATEAAA.VALID_TOKEN && setting_backupEnable == "1" && getRealBackEnable())
                {
                    try
                    {
                        bool needBackup = false;

                        // DayOfWeek counts Sunday as 0; mapping it to 7 numbers Monday to Sunday
                        // as 1 to 7, the form used in backupDay lists such as "1,2,3,4,5,6,7".
                        string dw = System.Convert.ToString((int)DateTime.Now.DayOfWeek);
                        if (dw == "0")
                            dw = "7";

                        // Zero-padding makes string order match clock order, so "09:05" sorts
                        // before "18:30" and string.Compare can test the start time. The date
                        // string serves as a once-per-day tag.
                        string time = string.Format("{0:00}", DateTime.Now.Hour) + ":" + string.Format("{0:00}", DateTime.Now.Minute);
                        string dateString = string.Format("{0:0000}", DateTime.Now.Year) + @"/" + string.Format("{0:00}", DateTime.Now.Month) + @"/" + string.Format("{0:00}", DateTime.Now.Day);

                        // With automation off, backup follows the schedule: nothing runs on
                        // unlisted days, and on a listed day the first tick at or after
                        // backupStartTime runs it once for that date. In automatic mode the first
                        // tick of each new date runs it.
                        if (getAutomation("DisableBackupAutomation") == "1")
                        {
                            if (backupDay.Contains(dw) == false)
                            {
                                // The timer is re-enabled before this early return because the
                                // method's last line is skipped.
                                backupScanTimer.Enabled = true;
                                return;
                            }

                            if (string.Compare(time, backupStartTime) >= 0 && dateString != backupTimeTag)
                            {
                                needBackup = true;
                                backupTimeTag = dateString;
                            }
                        }
                        else
                        {
                            if (dateString != backupTimeTag)
                            {
                                needBackup = true;
                                backupTimeTag = dateString;
                            }
                        }
                        // A NeedBackup request forces a scan whatever the schedule says, and is
                        // used up by writing "0".
                        if (getBackupSettingValue("NeedBackup") == "1")
                        {
                            setBackupSettingValue("NeedBackup", "0");
                            needBackup = true;
                        }
                        // Nothing is scanned until PCFolderID is known.
                        if (PCFolderID != "" && needBackup == true)
                        {
                            bool popupProcess = false;
                            if (getBackupSettingValue("HideBackupPopUP_Schedule") != "1" &&
                                getAutomation("DisableBackupAutomation") == "1"
                                )
                            {
                                // Start and finish popups appear only in scheduled mode, and are
                                // suppressed when the current time is outside the stored schedule
                                // window.
                                if (checkIfNeedDropBackupBecauseofScheduleStopTime())
                                {
                                    // 如果排程被stoptime 影響，則不會顯示備份中的IP-boby
                                    popupProcess = false; 
                                }
                                else
                                {
                                    popupProcess = true;
                                    sendBubbleMessage(MSG1.Replace("%value1%", DateTime.Now.ToString()));
                                }
                            }
                            syncProcess1.scanBackupFolders();
                            isInitBackupScanCompleted = true;
                            if (getBackupSettingValue("HideBackupPopUP_Schedule") != "1" &&
                                getAutomation("DisableBackupAutomation") == "1")
                            {
                                if (popupProcess)
                                    sendBubbleMessage(MSG2.Replace("%value1%", DateTime.Now.ToString()));
                            }
                        }
                        syncProcess1.lasterror = "";
                    }
                    catch
                    {
                        // Any failure in the backup step writes BackupEnable as "1".
                        setRealBackEnable(true);
                    }
                }
            }
            catch (Exception ex)
            {
                debugLog("INFO", "backupScanTimer_Tick error:" + ex.Message);
            }
            backupScanTimer.Enabled = true;
        }

        /// <summary>
        /// True only in scheduled mode, when today is not in BackupDay or the time is outside
        /// BackupStartTime to BackupStopTime, both ends included. Missing values default to every
        /// day, "00:00" and "23:59". For example, a window of "09:00" to "17:00" at "18:10" gives
        /// true.
        /// </summary>
        private bool checkIfNeedDropBackupBecauseofScheduleStopTime()
        {
            if (getAutomation("DisableBackupAutomation") == "1")
            {
                RegistryKey _key = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "BackupSetting"));
                string dWeek = "", st = "", et = "";
                try
                {
                    dWeek = (string)_key.GetValue("BackupDay");
                    st = (string)_key.GetValue("BackupStartTime");
                    et = (string)_key.GetValue("BackupStopTime");
                }
                catch
                {
                    dWeek = "1,2,3,4,5,6,7";
                    st = "00:00";
                    et = "23:59";
                }
                if (dWeek == null) dWeek = "1,2,3,4,5,6,7";
                if (st == null) st = "00:00";
                if (et == null) et = "23:59";
                _key.Close();
                _key = null;

                string dw = System.Convert.ToString((int)DateTime.Now.DayOfWeek);

                if (dw == "0")
                    dw = "7";

                string time = string.Format("{0:00}", DateTime.Now.Hour) + ":" + string.Format("{0:00}", DateTime.Now.Minute);

                if (dWeek.Contains(System.Convert.ToString(dw)))
                {
                    if (string.Compare(time, st) >= 0 && string.Compare(time, et) <= 0)
                    {
                        return false;
                    }
                    else
                    {
                        return true;
                    }
                }
                else
                {
                    return true;
                }
            }
            else { 
                return false;
            }
        }

        /// <summary>
        /// Writes a named value under the Stat subkey; an empty status is stored as an empty
        /// string.
        /// </summary>
        private void setStatus(string type, string status)
        {
            try
            {
                RegistryKey prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\" + "Stat"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                if (status == "")
                    prodbackupview.SetValue(type, "");
                else
                    prodbackupview.SetValue(type, status);
                prodbackupview.Close();
                prodbackupview = null;
            }
            catch { }
        }

        /// <summary>
        /// Writes the message to NewPop under two keys, the product root and its NewWebStorage
        /// subkey, and to the Windows Application event log. Each write has its own catch, so one
        /// failure does not stop the others.
        /// </summary>
        private void sendBubbleMessage(string message)
        {
            RegistryKey prodbackupview;
            try
            {
                prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                prodbackupview.SetValue("NewPop", message);
                prodbackupview.Close();
                prodbackupview = null;
            }
            catch { }
            try
            {
                prodbackupview = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\NewWebStorage"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                prodbackupview.SetValue("NewPop", message);
                prodbackupview.Close();
                prodbackupview = null;
            }
            catch { }
            try
            {
                EventLog myLog = new EventLog();
                myLog.Log = "Application";
                // WriteEntry registers this source on first use when it is missing, which needs
                // rights the process may lack; the catch drops that failure.
                myLog.Source = "BRIVERIA WebStorage";

                myLog.WriteEntry(message);
                myLog = null;
            }
            catch { }
        }

        /// <summary>
        /// Returns PRODUCT_NAME from the product root key; null when the value is missing, "" when
        /// the key cannot be read.
        /// </summary>
        private string getProductName()
        {
            try
            {
                RegistryKey _key; string value = "";

                _key = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"));
                value = (string)_key.GetValue("PRODUCT_NAME");
                return value;

            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Reads CurrentUser from the same root key and turns a missing value into "".
        /// </summary>
        private string getCurrentUser()
        {
            try
            {
                RegistryKey _key; string value = "";

                _key = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"));
                value = (string)_key.GetValue("CurrentUser");

                if (value == null)
                    value = "";
                _key.Close();
                _key = null;
                return value;

            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Sends the referral bonus request at most until it succeeds. It is skipped when isPrivate
        /// is set, and also once the Rb flag under the fixed Software key reads "1".
        /// </summary>
        private void applyRefereeBonus()
        {
            if (isPrivate)
                return;
            try
            {
                string req_XMLDATA;
                string return_XMLDATA = "";

                if (getBonusKey() != "1")
                {
                    debugLog("INFO", "send referral information");

                    Encoding utf8coder = Encoding.UTF8;

                    byte[] b_key;

                    // The 3DES key is chosen by the service id from GetSID; any id not listed uses
                    // the last key.
                    if (this.GetSID(true) == "10001")
                        b_key = System.Convert.FromBase64String("ft//aqUF37E/Nenvr4a1vN2EVNFuv64z");
                    else if (this.GetSID(true) == "10010")
                        b_key = System.Convert.FromBase64String("NgFlmTyE3Ab3g04U2HdN8JBDotGdnb70");
                    else if (this.GetSID(true) == "54591413")
                        b_key = System.Convert.FromBase64String("4MSW3XsYYpiq5DKX78GjcsoqcsWvfl/K");
                    else
                        b_key = System.Convert.FromBase64String("ZA0jkgnGHKnWrHvWYIreiqXwg4YGnR3I");

                    byte[] b_iv = { 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08 };
                    // The password is lowercased before UTF-8 encoding, encrypted with
                    // Des3.Des3EncodeECB and sent as Base64 in symmetrypwd.
                    byte[] b_data_in = utf8coder.GetBytes((userPassword).ToLower());

                    byte[] b_data_out = Des3.Des3EncodeECB(b_key, b_iv, b_data_in);
                    string base64EnryptString = System.Convert.ToBase64String(b_data_out);

                    // No request is sent without a user id or encrypted text.
                    if (string.IsNullOrEmpty(userID) || string.IsNullOrEmpty(base64EnryptString))
                        return;

                    // The provision block reports client type 0, the client version and the device
                    // identity fields the form read earlier.
                    req_XMLDATA =
                    "<?xml version=\"1.0\" encoding=\"utf-8\" ?>" +
                    "<applyrefereebonus>" +
                        "<userid>" + userID + "</userid>" +
                        "<symmetrypwd>" + base64EnryptString + "</symmetrypwd>" +
                        "<provision>" +
                            "<clienttype>0</clienttype>" +
                            "<clientversion>" + EeeStorageVersion + "</clientversion>" +
                            "<manufacturer>" + stringManufacturer + "</manufacturer>" +
                            "<productname>" + stringProductName + "</productname>" +
                            "<machineid>" + stringSystemSerialNumber + "</machineid>" +
                            "<uuid>" + stringUUID + "</uuid>" +
                            "<mac>" + eth0MACAddress + "</mac>" +
                        "</provision>" +
                    "</applyrefereebonus>";

                    // Any response that contains a status element counts as delivered, whatever
                    // status it reports, and sets the flag so later calls do not send again.
                    return_XMLDATA = postData(servicePortalURL + "/member/applyrefereebonus/", req_XMLDATA);
                    // parsing "<status>xxx</status>"
                    if (return_XMLDATA.IndexOf("<status>") != -1)
                    {
                        debugLog("INFO", "set referral key");
                        setBonusKey("1");
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Writes Rb directly under the fixed Software path, not through
        /// GetRealProductCurrentUserRegPath; returns "" after writing and "1" on failure.
        /// </summary>
        private string setBonusKey(string status)
        {
            try
            {
                RegistryKey _key; string value = "";

                _key = Reg_GetCurrentUser("Software\\OBSAZA", RegistryKeyPermissionCheck.ReadWriteSubTree);
                _key.SetValue("Rb", status);

                return value;

            }
            catch
            {
                return "1";
            }
        }

        /// <summary>
        /// Returns "1" when the key cannot be opened, which applyRefereeBonus treats as already
        /// sent; a missing value gives null, so the request goes out.
        /// </summary>
        private string getBonusKey()
        {
            try
            {
                RegistryKey _key; string value = "";

                _key = Reg_GetCurrentUser("Software\\OBSAZA", RegistryKeyPermissionCheck.ReadWriteSubTree);
                value = (string)_key.GetValue("Rb");

                return value;

            }
            catch
            {
                return "1";
            }
        }

    }

}
