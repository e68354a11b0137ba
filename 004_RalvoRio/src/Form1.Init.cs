/*
 * Sets up the client's local sync state: working folders, file watchers, folder rule tables and
 * the bulk sync worker. `init` clears the temp folders and works out the main sync folder path
 * from the registry or a default, moving an older folder when needed. It then builds
 * `syncProcess1`, resets the scan status flags and starts the tick timer. `addBackupFolder` and
 * `loadSyncRules` create `FileSystemWatcher`s whose events all go through `fswEvent`, and
 * `CheckFSW` uses the shared `path_list` so each path is watched once. `loadSyncRules` and
 * `RemoveSpecialFolder` fill and shrink the parallel special-folder arrays under `locker1`, and
 * `initBulkProcess` copies those arrays and the account settings into a `BulkProcess`.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

using IWshRuntimeLibrary;
using System.Management;
using System.Net.Sockets;
using System.Net.NetworkInformation;

using System.Security.Cryptography;
using System.Web;
using System.Runtime.InteropServices;
using Obsaza.Utility;//for base64
using System.Globalization;
using System.Net.Cache;
using obsaZaDLL;
using System.Xml.XPath;
using log4net;

namespace RalvoRio
{
    public partial class Form1 : System.Windows.Forms.Form
    {
        /// <summary>
        /// Starts watching one backup location, which may be a single file or a folder. Nothing
        /// happens when `CheckFSW` reports the path as already watched. Any exception, from the
        /// registry or the file system, is logged and ends the call.
        /// </summary>
        private void addBackupFolder(string localPath, string name)
        {
            FileSystemWatcher fsw = new FileSystemWatcher();
            // 65536 bytes is a 64 KB change buffer, which lets the watcher hold more pending
            // notifications during bursts of changes before it overflows.
            fsw.InternalBufferSize = 65536;
            try
            {
                // `CheckFSW` records the path before any setup below runs, so any later call with
                // the same path returns early here.
                if (!CheckFSW(localPath))
                {

                    // The presentation value is set to "0" only when none is stored yet and
                    // `PCFolderID` is not "-10000". The view is then refreshed so the change shows
                    // in the shell.
                    if (getPresentation(localPath, true) == "" && PCFolderID != "-10000")
                    {
                        setPresentation(localPath, "0", true);
                        Lorravel.BulkProcess.refreshExplore(localPath);
                    }
                    // A path that is an existing file is watched through its parent folder,
                    // filtered to that one file name. For example, C:\Data\notes.txt is watched as
                    // path C:\Data with filter notes.txt, without subfolders.
                    if (System.IO.File.Exists(localPath))
                    {
                        fsw.IncludeSubdirectories = false;
                        fsw.Path = System.IO.Path.GetDirectoryName(localPath);
                        fsw.Filter = System.IO.Path.GetFileName(localPath);
                    }
                    else
                    {
                        // Any path that is not an existing file is treated as a folder, created if
                        // missing, and watched with all of its subfolders.
                        if (!System.IO.Directory.Exists(localPath))
                        {
                            System.IO.Directory.CreateDirectory(localPath);
                        }
                        fsw.IncludeSubdirectories = true;
                        fsw.Path = localPath;
                    }
                    Microsoft.Win32.RegistryKey regkey;
                    // The exclusion rule table is loaded from the registry only on first use and
                    // then shared by every watcher. Each value name becomes a lower-cased key with
                    // an empty value, so lookups are effectively case-insensitive.
                    if (SelectiveSyncRule == null)
                    {
                        SelectiveSyncRule = new Hashtable();
                        regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupRule\\UnSyncRule"));
                        String[] value_names = regkey.GetValueNames();
                        if (value_names != null)
                        {
                            for (int i = 0; i < value_names.Length; i++)
                            {
                                String value_name = "";
                                value_name = value_names[i].ToLower(System.Globalization.CultureInfo.CurrentCulture);
                                // `Hashtable.Add` throws on a duplicate key. Registry value names
                                // within one key are already unique regardless of case, so
                                // lower-casing them does not create collisions.
                                SelectiveSyncRule.Add(value_name, "");
                            }
                        }
                        regkey.Close();
                        regkey = null;
                    }

                    // The team exclusion table follows the same lazy, load-once pattern from the
                    // `UnSyncTeamRule` key.
                    if (SelectiveTeamRule == null)
                    {
                        SelectiveTeamRule = new Hashtable();
                        regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupRule\\UnSyncTeamRule"));
                        String[] value_names = regkey.GetValueNames();
                        if (value_names != null)
                        {
                            for (int i = 0; i < value_names.Length; i++)
                            {
                                String value_name = "";
                                value_name = value_names[i].ToLower(System.Globalization.CultureInfo.CurrentCulture);
                                SelectiveTeamRule.Add(value_name, "");
                            }
                        }
                        regkey.Close();
                        regkey = null;
                    }

                    // Each handler captures its sender and arguments in a closure and passes the
                    // real handler to `fswEvent`, so every watcher event runs through that one
                    // wrapper rather than directly on the watcher's thread.
                    fsw.Created += (s, e) => fswEvent(() => fsw_Created(s, e));
                    fsw.Changed += (s, e) => fswEvent(() => fsw_Changed(s, e));
                    fsw.Renamed += (s, e) => fswEvent(() => fsw_Renamed(s, e));
                    fsw.Deleted += (s, e) => fswEvent(() => fsw_Deleted(s, e));
                    // Events are switched on only after the path, filter and handlers are all set,
                    // so no change is raised against a half-configured watcher.
                    fsw.EnableRaisingEvents = true;

                    debugLog("INFO", "Add a backup folder ok:" + name + ", local path =" + localPath);


                }
            }
            catch (Exception e)
            {
                debugLog("Error", "addBackupFolder I/O failed:" + e.Message);
            }
        }
        /// <summary>
        /// One-time startup setup. It resets the temp folders, prepares the hidden mirror folder,
        /// resolves `mainSyncFolderPath`, and configures `syncProcess1` from the form's fields. It
        /// then resets the four scan and event status flags and starts the tick timer. Any
        /// exception after the temp-folder step is logged and skips the rest of the setup.
        /// </summary>
        private void init()
        {
            try
            {
                // Both temp folders are removed with their contents and then recreated empty.
                // Everything here is in one silent try, so if the first delete throws, for example
                // because the folder does not exist, the later steps in this block are skipped.
                try
                {
                    System.IO.Directory.Delete(downloadTempPath, true);
                    System.IO.Directory.Delete(uploadTempPath, true);
                    System.IO.Directory.CreateDirectory(downloadTempPath);
                    System.IO.Directory.CreateDirectory(uploadTempPath);
                    debugLog("INFO", "Clear temp folder ok!");
                }
                catch
                {

                }

                DBPath = logpath + "\\client.db";
                Microsoft.Win32.RegistryKey regkey2 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"));
                // `Upgarage` is read only so it can be written to the log.
                string Upgarage = (string)regkey2.GetValue("Upgarage");
                debugLog("INFO", "Upgarage:" + Upgarage);
                regkey2 = null;


                // The mirror folder is created only when missing. It is marked Hidden and System
                // and gets a readme, which is written only if no readme is already there.
                if (!System.IO.Directory.Exists(mirrorFolderPath))
                {
                    System.IO.Directory.CreateDirectory(mirrorFolderPath);
                    System.IO.DirectoryInfo p = new System.IO.DirectoryInfo(mirrorFolderPath);
                    p.Attributes = System.IO.FileAttributes.Hidden | System.IO.FileAttributes.System;
                    p = null;
                    if (!System.IO.File.Exists(mirrorFolderPath + "\\readme.txt"))
                    {
                        System.IO.StreamWriter f2 = new System.IO.StreamWriter(mirrorFolderPath + "\\readme.txt");
                        f2.WriteLine("This folder is used by BRIVERIA WebStorage, please do not delete!");
                        f2.Close();
                    }

                }
                mainSyncFolder = defaultRootFolder;
                if (mainSyncFolder == "" || mainSyncFolder == null)
                    mainSyncFolder = "MySyncFolder";
                mainSyncFolderPath = webStoragePath + "\\" + userID + "\\" + mainSyncFolder;

                if (getCurrentUser() != "")
                {
                    string finalUser = getCurrentUser();
                    // A per-user `MySyncFolderPath` setting overrides the default path. A trailing
                    // backslash is trimmed, so D:\Sync\ becomes D:\Sync, which keeps later string
                    // comparisons and path joins consistent.
                    Microsoft.Win32.RegistryKey regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + finalUser + "\\BackupSetting"));

                    mySyncFolderPath = (string)regkey.GetValue("MySyncFolderPath");
                    if (mySyncFolderPath != null)
                        if (mySyncFolderPath.EndsWith("\\"))
                            mySyncFolderPath = mySyncFolderPath.Substring(0, mySyncFolderPath.Length - 1);
                }

                if (mySyncFolderPath != null && mySyncFolderPath != "")
                {
                    mainSyncFolderPath = mySyncFolderPath;
                }
                else
                {
                    //自動搬移舊MySyncFolder到新位置    (v1.3.13 相容)
                    try
                    {
                        // Migration runs only when no custom path is stored. `userID` is
                        // overwritten here with the current user before the old location under
                        // Documents is built.
                        if (getCurrentUser() != "")
                        {
                            userID = getCurrentUser();
                            debugLog("INFO", "version > 1.3.13, start to check if to move old mysyncfolder");
                            string OldMySyncFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\BRIVERIA WebStorage\\" + userID + "\\MySyncFolder";
                            debugLog("INFO", "old mysyncfolder Path:" + OldMySyncFolderPath);
                            if (System.IO.Directory.Exists(OldMySyncFolderPath))
                            {
                                debugLog("INFO", "old mysyncfolder exist");
                                System.IO.DirectoryInfo oldmysyncfolder = new System.IO.DirectoryInfo(OldMySyncFolderPath);
                                System.IO.DirectoryInfo newmysyncfolder = new System.IO.DirectoryInfo(mainSyncFolderPath);

                                // Nothing is moved when the old and new paths are equal. Otherwise
                                // the target counts as empty if it does not exist or has no
                                // entries, and only then does the copy run.
                                if (OldMySyncFolderPath != mainSyncFolderPath)
                                {
                                    debugLog("INFO", "old != new");
                                    string[] folders = new string[0];
                                    string[] files = new string[0];
                                    if (System.IO.Directory.Exists(mainSyncFolderPath))
                                    {
                                        folders = System.IO.Directory.GetDirectories(mainSyncFolderPath, "*");
                                        files = System.IO.Directory.GetFiles(mainSyncFolderPath, "*.*");
                                    }
                                    // The move runs only when the target has no files and no
                                    // subfolders.
                                    if (files.Length == 0 && folders.Length == 0)
                                    {
                                        debugLog("INFO", "new is brand new");
                                        // The mirror entry for the old folder is named after its
                                        // full path with the colons removed. For example,
                                        // C:\Users\a\Documents\... maps to
                                        // `mirrorFolderPath`\C\Users\a\Documents\..., and it is
                                        // deleted so no stale mirror remains.
                                        if (System.IO.Directory.Exists(mirrorFolderPath + "\\" + OldMySyncFolderPath.Replace(":", "")))
                                            System.IO.Directory.Delete(mirrorFolderPath + "\\" + OldMySyncFolderPath.Replace(":", ""), true);
                                        CopyAll(oldmysyncfolder, newmysyncfolder);
                                        createMySyncFolderShortCut();
                                        debugLog("INFO", "init mainsyncfolderpath ok");
                                        // The old folder is sent to the Recycle Bin only after
                                        // `CopyAll` and the shortcut step have returned without
                                        // throwing. Only error dialogs are shown. Any failure in
                                        // this migration is swallowed by the surrounding catch.
                                        Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(OldMySyncFolderPath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin);
                                        debugLog("INFO", "move MySyncFolder ok! from " + OldMySyncFolderPath + " to " + mainSyncFolderPath);
                                    }
                                }
                            }
                        }
                    }
                    catch { }
                }

                // This check runs whichever path was chosen above, so it applies equally to the
                // default, custom or migrated folder.
                checkMainSyncFolderExist();

                debugLog("INFO", "init mainsyncfolderpath ok");
                if (getCurrentUser() != "")
                {
                    createMySyncFolderShortCut();
                    debugLog("INFO", "init mysyncfolder shortcut ok");
                }

                // Language strings must be loaded before the worker gets its wording.
                // `languageString` and the `replaceLanguage_GetWording` calls below depend on
                // them.
                LoadLanguageString();

                // `OBPD` and `SURL1` are passed by reference to the constructor. The remaining
                // settings are copied field by field, so later changes to the form's fields do not
                // reach `syncProcess1` unless they are copied again.
                syncProcess1 = new Lorravel.BulkProcess(ref OBPD, ref SURL1);
                syncProcess1.languageString = languageString;

                syncProcess1.Business_BusinessFolderPath = Business_BusinessFolderPath;

                syncProcess1.inlastCommand = inlastCommand;

                try
                {
                    // If the wording lookup throws, the literal "Non-existent" is used so the
                    // field is never left unset.
                    syncProcess1.strNotExist = replaceLanguage_GetWording("collaboration_non_existent");
                }
                catch
                {
                    syncProcess1.strNotExist = "Non-existent";
                }

                syncProcess1.PrivateCollaborationEnable = PrivateCollaborationEnable;
                syncProcess1.PrivateOpenIDLogin = PrivateOpenIDLogin;
                syncProcess1.HomeCloud_isHomeCloud = HomeCloud_isHomeCloud;
                syncProcess1.MaxReplaceKeyLength = MaxReplaceKeyLength;
                syncProcess1.ReplaceKeyPreFixLength = ReplaceKeyPreFixLength;
                syncProcess1.strWorkID = strWorkID;
                syncProcess1.strProductFullName = strProductFullName;
                syncProcess1.strPanelAPFileName = strPanelAPFileName;
                syncProcess1.strProductName = strProductName;

                syncProcess1.stringProgKey = stringProgKey;

                syncProcess1.inMainLocalCollaborationPath = mainLocalCollaborationPath;
                syncProcess1.inMainLocalTeamFolderPath = mainLocalTeamFolderPath;
                syncProcess1.strErrMsg242 = replaceLanguage_GetWording("collaboration_over_limit");


                debugLog("INFO", "init syncprocess ok");

                // All four status values are reset to "0" at startup so no state from an earlier
                // session carries over.
                setStatus("BackupScanStatus", "0");
                setStatus("SyncScanStatus", "0");
                setStatus("BackupEventStatus", "0");
                setStatus("SyncEventStatus", "0");
                debugLog("INFO", "reset sync and backup status ok");

                // Both scan timers get a 30-second interval here but are not enabled. The tick
                // timer fires every 10 seconds, and with `AutoReset` false it fires only once
                // until it is re-enabled.
                syncScanTimer.Interval = 30 * 1000;
                backupScanTimer.Interval = 30 * 1000;
                tickTimer.Interval = 10 * 1000;
                tickTimer.Enabled = true;
                tickTimer.AutoReset = false;
                debugLog("INFO", "start timer ok");
                debugLog("INFO", "init ok!");

            }
            catch (Exception e)
            {
                debugLog("Error", "init: Unexpected Error. " + e.Message);
            }
        }
        /// <summary>
        /// Writes one named value under the user's `Stat\&lt;key&gt;` registry key with read-write
        /// access. An empty `value` is stored as an empty string. Any registry error is ignored, so
        /// callers get no failure signal.
        /// </summary>
        private void updateOnProcessingFileValue(string key, string name, string value)
        {
            try
            {
                Microsoft.Win32.RegistryKey regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\Stat\\" + key), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                if (value == "")
                    regkey.SetValue(name, "");
                else
                    regkey.SetValue(name, value);
                regkey = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Tells a caller whether a watcher already exists for `path`, and if not, claims the path.
        /// The match is an exact, case-sensitive string compare over `path_list`, so C:\A and c:\a
        /// count as different paths. A new path is appended and false is returned. If anything
        /// throws, false is returned and the caller goes on to create a watcher.
        /// </summary>
        private bool CheckFSW(string path)
        {
            try
            {
                for (int i = 0; i < path_list.Count; i++)
                {
                    if ((string)path_list[i] == path) return true;
                }
                path_list.Add(path);
                return false;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Builds the watcher for the main sync folder, then registers every special folder from
        /// the registry through `addSpecialFolder`. The sources are collaboration items, "Normal"
        /// paths and "Misc" keywords. The method returns at once when `getDisableSync()` is "1".
        /// The whole body runs under `locker1`, the same lock `initBulkProcess` takes when it reads
        /// the special-folder arrays.
        /// </summary>
        private void loadSyncRules()
        {
            if (getDisableSync() == "1")
                return;

            lock (locker1)
            {
                try
                {
                    if (!CheckFSW(mainSyncFolderPath))
                    {

                        // Unlike `addBackupFolder`, this call passes false as the last argument
                        // and makes no explorer refresh.
                        if (getPresentation(mainSyncFolderPath, true) == "")
                        {
                            setPresentation(mainSyncFolderPath, "0", false);
                        }
                        fsw = new System.IO.FileSystemWatcher();
                        fsw.InternalBufferSize = 65536;
                        fsw.Path = mainSyncFolderPath;
                        fsw.IncludeSubdirectories = true;

                        // This is the same lazy, load-once fill of `SelectiveSyncRule` as in
                        // `addBackupFolder`, so whichever method runs first loads the table.
                        if (SelectiveSyncRule == null)
                        {
                            SelectiveSyncRule = new Hashtable();
                            Microsoft.Win32.RegistryKey regkey;
                            regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupRule\\UnSyncRule"));
                            String[] value_names = regkey.GetValueNames();
                            if (value_names != null)
                            {
                                for (int i = 0; i < value_names.Length; i++)
                                {
                                    String value_name = "";
                                    value_name = value_names[i].ToLower(System.Globalization.CultureInfo.CurrentCulture);
                                    SelectiveSyncRule.Add(value_name, "");
                                }
                            }
                            regkey.Close();
                            regkey = null;
                        }

                        fsw.Created += (s, e) => fswEvent(() => fsw_Created(s, e));
                        fsw.Changed += (s, e) => fswEvent(() => fsw_Changed(s, e));
                        fsw.Renamed += (s, e) => fswEvent(() => fsw_Renamed(s, e));
                        fsw.Deleted += (s, e) => fswEvent(() => fsw_Deleted(s, e));

                        // The filter covers names, attributes, size, write and access times and
                        // security. This makes the main folder's watcher react to more kinds of
                        // change than the backup watchers, which keep the default filter.
                        fsw.NotifyFilter = (((((NotifyFilters.FileName | NotifyFilters.DirectoryName)
                            | NotifyFilters.Attributes)
                            | NotifyFilters.Size)
                            | NotifyFilters.LastWrite)
                            | NotifyFilters.LastAccess)
                            | NotifyFilters.Security;
                        fsw.EnableRaisingEvents = true;
                        // Rule set "1" is cleared before the main folder is added again, so
                        // repeated loads start from a fresh rule list rather than adding entries
                        // on top of old ones.
                        clearRegistryRules("1");
                        setRegistryRules("1", mainSyncFolderPath);
                        clearBackupExcluRule(mainSyncFolderPath);
                        createMySyncFolderShortCut();
                        debugLog("INFO", "loadSyncRules: Add a sync folder ok: local path =" + mainSyncFolderPath);
                    }
                }
                catch
                {
                    // If main folder setup fails, the special-folder count is reset to 0 and the
                    // method returns. No special folders are loaded without a working main
                    // watcher.
                    debugLog("ERROR", "loadSyncRules error: mainSyncFolderPath = " + mainSyncFolderPath);
                    specialFolderListCount = 0;
                    return;
                }

                try
                {
                    string finalUser = getCurrentUser();
                    Microsoft.Win32.RegistryKey regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + finalUser + "\\BackupSetting\\SyncRule\\Normal"));
                    // In the "Normal" key, each value name is a folder ID and its data is a
                    // Base64-encoded local path. In the "Misc" key, each value's data is a keyword
                    // naming a well-known folder.
                    string[] s = regkey.GetValueNames();

                    Microsoft.Win32.RegistryKey regkey2 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + finalUser + "\\BackupSetting\\SyncRule\\Misc"));
                    string[] s2 = regkey2.GetValueNames();
                    try
                    {
                        // Failures loading business or team folder rules are ignored so they
                        // cannot stop the collaboration and normal folders below from loading.
                        if (Business_IsBusinessAccount)
                        {
                            LoadBusinessFolderRule(finalUser);
                        }
                    }
                    catch { }
                    try
                    {
                        LoadTeamFolderRule(finalUser);
                    }
                    catch { }

                    mainLocalCollaborationPath = webStoragePath + "\\" + userID + "\\CollaborationFolder\\";

                    string myCollaborationPath = "";

                    if (getCurrentUser() != "")
                    {
                        Microsoft.Win32.RegistryKey regkey3 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + finalUser + "\\BackupSetting"));
                        myCollaborationPath = (string)regkey3.GetValue("MyCollaborationPath");
                        // A trailing backslash is trimmed and then added back when the path is
                        // used. For example, E:\Collab and E:\Collab\ both become E:\Collab\, so
                        // `mainLocalCollaborationPath` always ends with exactly one separator
                        // before folder names are appended.
                        if (myCollaborationPath != null)
                            if (myCollaborationPath.EndsWith("\\"))
                                myCollaborationPath = myCollaborationPath.Substring(0, myCollaborationPath.Length - 1);
                    }

                    if (myCollaborationPath != null && myCollaborationPath != "")
                    {
                        mainLocalCollaborationPath = myCollaborationPath;
                        if (!mainLocalCollaborationPath.EndsWith("\\"))
                            mainLocalCollaborationPath = mainLocalCollaborationPath + "\\";
                    }
                    Microsoft.Win32.RegistryKey registryKey11 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting\\SyncRule\\CollaborationRule"));
                    string[] valueNames = registryKey11.GetValueNames();

                    debugLog("INFO", "Collaboration items:" + Convert.ToString(valueNames.Length));
                    // Collaboration folders are registered only when there is at least one item
                    // and `PrivateCollaborationEnable` is on.
                    if (valueNames.Length > 0 && PrivateCollaborationEnable)
                    {
                        if (!System.IO.Directory.Exists(mainLocalCollaborationPath))
                            System.IO.Directory.CreateDirectory(mainLocalCollaborationPath);

                        createCollaborationFolderShortCut();
                        for (int i = 0; i <= valueNames.Length - 1; i++)
                        {
                            string Setting = (string)registryKey11.GetValue(valueNames[i]);
                            if (Setting == "" || valueNames[i] == "")
                                continue;

                            // Each item is a ';'-separated record that must have at least 11
                            // fields, with fields 0, 1 and 3 non-empty. Shorter or incomplete
                            // records are skipped. Field 10 is the local folder name, and the
                            // folder is created up front only when field 2 is "1".
                            string[] values = Setting.Split(';');
                            if (values.Length < 11)
                                continue;
                            if (values[0] == "" || values[1] == "" || values[3] == "")
                                continue;

                            if (valueNames[i] != "")
                            {
                                string Setting2 = values[10];

                                setRegistryRules("1", mainLocalCollaborationPath + Setting2);
                                if (values[2] == "1")
                                {
                                    if (!System.IO.Directory.Exists(mainLocalCollaborationPath + Setting2))
                                        System.IO.Directory.CreateDirectory(mainLocalCollaborationPath + Setting2);
                                }
                                debugLog("INFO", "Collaboration addSpecialFolder:" + Setting2 + " - " + values[6]);
                                // Field 1 and field 0 are passed to `addSpecialFolder` as its
                                // third and fourth arguments, and field 6 is passed as the fifth.
                                // The sixth argument is true only when field 8 is "1".
                                addSpecialFolder(mainLocalCollaborationPath + Setting2, Setting2, values[1], values[0], values[6], values[8] == "1", 0, "", "");
                            }
                        }
                    }
                    debugLog("INFO", "normal items:" + Convert.ToString(s.Length));
                    debugLog("INFO", "misc items:" + Convert.ToString(s2.Length));

                    // Empty names or empty data are skipped. Each remaining value is
                    // Base64-decoded into a local path and registered under its value name as the
                    // folder ID.
                    for (int i = 0; i <= s.Length - 1; i++)
                    {
                        if ((string)regkey.GetValue(s[i]) == "" || s[i] == "")
                            continue;
                        if (s[i] != "")
                        {
                            setRegistryRules("1", SimpleBase64.Decode((string)regkey.GetValue(s[i])));
                            clearBackupExcluRule(SimpleBase64.Decode((string)regkey.GetValue(s[i])));
                            addSpecialFolder(SimpleBase64.Decode((string)regkey.GetValue(s[i])), s[i], "", "", "FF", false, 0, "", "");
                        }
                    }
                    // Misc entries are matched by keyword, and unrecognized keywords are ignored.
                    // Most entries use their value name as the folder ID, except `IE_HISTORY`,
                    // which always uses "SYNC_HISTORY", and the messenger entry, which builds an
                    // ID for each account.
                    for (int i = 0; i <= s2.Length - 1; i++)
                    {
                        if ((string)regkey2.GetValue(s2[i]) == "")
                            continue;
                        else if ((string)regkey2.GetValue(s2[i]) == "MSN_HISTORY")
                        {
                            // Each subkey under the messenger's per-account settings is checked,
                            // except one named "0". An account with an empty or missing
                            // `MessageLogPath` is skipped. Each remaining account's log folder is
                            // added with ID `SYNC_MSNHISTORY_` plus the subkey name.
                            Microsoft.Win32.RegistryKey regkey3 = Reg_GetCurrentUser("Software\\Microsoft\\MSNMessenger\\PerPassportSettings");

                            string[] valuenames = regkey3.GetSubKeyNames();

                            for (int j = 0; j < valuenames.Length; j++)
                            {
                                if (valuenames[j] == "0")
                                    continue;
                                else
                                {
                                    Microsoft.Win32.RegistryKey regkey4 = Reg_GetCurrentUser("Software\\Microsoft\\MSNMessenger\\PerPassportSettings\\" + valuenames[j]);
                                    string path = (string)regkey4.GetValue("MessageLogPath");
                                    if (path == "" || path == null)
                                        continue;
                                    setRegistryRules("1", path);
                                    clearBackupExcluRule(path);
                                    addSpecialFolder(path, "SYNC_MSNHISTORY_" + valuenames[j], "", "", "FF", false, 0, "", "");
                                    regkey4 = null;
                                }
                            }
                            regkey3 = null;
                        }
                        else if ((string)regkey2.GetValue(s2[i]) == "IE_FAVORITES")
                        {
                            string folderKey = s2[i];

                            debugLog("INFO", Environment.GetFolderPath(System.Environment.SpecialFolder.Favorites));
                            setRegistryRules("1", Environment.GetFolderPath(System.Environment.SpecialFolder.Favorites));
                            clearBackupExcluRule(Environment.GetFolderPath(Environment.SpecialFolder.Favorites));
                            addSpecialFolder(Environment.GetFolderPath(Environment.SpecialFolder.Favorites), folderKey, "", "", "FF", false, 0, "", "");
                        }
                        else if ((string)regkey2.GetValue(s2[i]) == "IE_HISTORY")
                        {
                            setRegistryRules("1", Environment.GetFolderPath(Environment.SpecialFolder.History));
                            clearBackupExcluRule(Environment.GetFolderPath(Environment.SpecialFolder.History));
                            addSpecialFolder(Environment.GetFolderPath(Environment.SpecialFolder.History), "SYNC_HISTORY", "", "", "FF", false, 0, "", "");
                        }
                        else if ((string)regkey2.GetValue(s2[i]) == "BIGPACKER")
                        {
                            string folderKey = s2[i];
                            // `BIGPACKER` and `CALENDAR` folders live under the user's
                            // application-data folder in a per-user subfolder. They are created if
                            // missing so the watcher has a path to attach to.
                            if (!System.IO.Directory.Exists(Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\BRIVERIA WebStorage\\" + userID + "\\BigPacker"))
                                System.IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\BRIVERIA WebStorage\\" + userID + "\\BigPacker");
                            debugLog("INFO", Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\BRIVERIA WebStorage\\" + userID + "\\BigPacker");
                            setRegistryRules("1", Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\BRIVERIA WebStorage\\" + userID + "\\BigPacker");
                            clearBackupExcluRule(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\BRIVERIA WebStorage\\" + userID + "\\BigPacker");
                            addSpecialFolder(Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\BRIVERIA WebStorage\\" + userID + "\\BigPacker", folderKey, "", "", "FF", false, 0, "", "");
                        }
                        else if ((string)regkey2.GetValue(s2[i]) == "CALENDAR")
                        {
                            string folderKey = s2[i];
                            if (!System.IO.Directory.Exists(Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\BRIVERIA WebStorage\\" + userID + "\\Calendar"))
                                System.IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\BRIVERIA WebStorage\\" + userID + "\\Calendar");
                            debugLog("INFO", Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\BRIVERIA WebStorage\\" + userID + "\\Calendar");
                            setRegistryRules("1", Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\BRIVERIA WebStorage\\" + userID + "\\Calendar");
                            clearBackupExcluRule(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\BRIVERIA WebStorage\\" + userID + "\\Calendar");
                            addSpecialFolder(Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\BRIVERIA WebStorage\\" + userID + "\\Calendar", folderKey, "", "", "FF", false, 0, "", "");
                        }
                        else if ((string)regkey2.GetValue(s2[i]) == "WINDOWS_CONTACT")
                        {
                            string folderKey = s2[i];
                            // The Contacts path is derived from the Documents folder's parent. For
                            // example, C:\Users\a\Documents gives C:\Users\a\Contacts.
                            setRegistryRules("1", System.IO.Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.Personal)) + "\\Contacts");
                            clearBackupExcluRule(System.IO.Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.Personal)) + "\\Contacts");
                            addSpecialFolder(System.IO.Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.Personal)) + "\\Contacts", folderKey, "", "", "FF", false, 0, "", "");
                        }
                    }
                }
                catch (Exception e)
                {
                    // On any error in the rule loading, the special-folder count is reset to 0.
                    // Callers then see no special folders rather than a partly filled list.
                    debugLog("ERROR", "program error, message = " + e.Message + ", stack trace = " + e.StackTrace);
                    specialFolderListCount = 0;
                }
            debugLog("INFO", "Exit load sync rules");
            
            }
             
        }
        /// <summary>
        /// Builds the local folder name for a collaboration entry as `RawEntryName`_`UserID` plus
        /// whatever the alias adds. For example, alias "Docs (2)" with name "Docs" and user "u1"
        /// gives "Docs_u1 (2)". An empty or null alias, or one equal to the name, gives "Docs_u1".
        /// `Replace` removes every occurrence of the name from the alias, so alias "DocsDocs" also
        /// gives "Docs_u1". On any exception the plain name_user form is returned.
        /// </summary>
        private string Collaboration_GetLoaclCollaborationFolderName(string inAlias, string RawEntryName, string UserID)
        {
            try
            {
                if (String.IsNullOrEmpty(inAlias))
                {
                    return RawEntryName + "_" + UserID;
                }
                if (inAlias == RawEntryName)
                {
                    return RawEntryName + "_" + UserID;
                }
                return RawEntryName + "_" + UserID + inAlias.Replace(RawEntryName, "");
            }
            catch
            {
                return RawEntryName + "_" + UserID;
            }
        }
        /// <summary>
        /// Drops one special folder by ID from the parallel special-folder arrays and stops its
        /// watcher. Nothing happens for a null or empty ID, an empty list or an ID not in the list.
        /// Only the first matching slot is removed.
        /// </summary>
        private void RemoveSpecialFolder(string FolderID)
        {
            debugLog("INFO", "RemoveSpecialFolder FolderID:" + FolderID);
            if (string.IsNullOrEmpty(FolderID)) return;
            if (specialFolderListCount == 0) return;
            bool findit = false;
            // A first pass only checks that the ID exists, so the arrays are left untouched when
            // it is absent.
            for (int i = 0; i < specialFolderListCount; i++)
            {
                if (specialFolderIDList[i] == FolderID)
                {
                    findit = true;
                }
            }
            if (!findit) return;
            for (int i = 0; i < specialFolderListCount; i++)
            {
                if (specialFolderIDList[i] == FolderID)
                {
                    string removePath = specialFolderLocalPathList[i];
                    // The entries after this slot move down one, so the count still covers every
                    // entry that is left, and the freed last slot is blanked.
                    for (int j = i; j < specialFolderListCount - 1; j++)
                    {
                        specialFolderLocalPathList[j] = specialFolderLocalPathList[j + 1];
                        specialFolderDisplayList[j] = specialFolderDisplayList[j + 1];
                        specialFolderIDList[j] = specialFolderIDList[j + 1];
                        specialFolderUserIDList[j] = specialFolderUserIDList[j + 1];
                        specialFolderLastChangeSeq[j] = specialFolderLastChangeSeq[j + 1];
                        specialFolderPrivilegeList[j] = specialFolderPrivilegeList[j + 1];
                        specialFolderFileSizeLimitList[j] = specialFolderFileSizeLimitList[j + 1];
                        specialFolderExtList[j] = specialFolderExtList[j + 1];
                        specialFolderUnSyncList[j] = specialFolderUnSyncList[j + 1];
                    }
                    specialFolderListCount--;
                    specialFolderLocalPathList[specialFolderListCount] = "";
                    specialFolderDisplayList[specialFolderListCount] = "";
                    specialFolderIDList[specialFolderListCount] = "";
                    specialFolderUserIDList[specialFolderListCount] = "";
                    specialFolderLastChangeSeq[specialFolderListCount] = "";
                    specialFolderPrivilegeList[specialFolderListCount] = "";
                    // Watchers are matched by path, ignoring case. The loop runs over a copy from
                    // `ToArray`, so removing from `sfsw` while looping is allowed. Events are
                    // switched off before removal so no more callbacks arrive for that folder.
                    foreach (FileSystemWatcher sfsw1 in sfsw.ToArray())
                    {
                        if (sfsw1.Path.ToLower(System.Globalization.CultureInfo.CurrentCulture) == removePath.ToLower(System.Globalization.CultureInfo.CurrentCulture))
                        {
                            sfsw1.EnableRaisingEvents = false;
                            sfsw.Remove(sfsw1);
                        
                            debugLog("INFO", "Remove a Special sync folder ok.local path =" + removePath);
                        }
                    }
                    // The loop stops after the first match, so a duplicate ID further on stays in
                    // the list.
                    break;
                }
            }
        }
        /// <summary>
        /// Copies account credentials, endpoints, paths, machine identity, messages and the folder
        /// lists from the form and `AAAprocess` into `process` before it runs. The lock order is
        /// `locker2` and then `locker1`. Code that takes both locks elsewhere must use the same
        /// order, or the two can deadlock.
        /// </summary>
        private void initBulkProcess(Lorravel.AAA AAAprocess, Lorravel.BulkProcess process)
        {

            lock (locker2)
            {
                process.encryptedUserID = encryptedUserID;
                process.userID = AAAprocess.userID;
                process.userPassword = AAAprocess.userPassword;
                process.etagString = AAAprocess.etagString;

                // A token is fetched fresh with `getToken(true)` rather than copied from
                // `AAAprocess`.
                process.tokenString = getToken(true);
                process.SURL1 = SURL1;

                process.fileRelayURL = AAAprocess.fileRelayURL;
                process.serviceGatewayURL = AAAprocess.serviceGatewayURL;
                process.servicePortalURL = AAAprocess.servicePortalURL;

                process.mainSyncFolder = mainSyncFolder;
                process.mainSyncFolderPath = mainSyncFolderPath;
                // This count is read before `locker1` is taken. The copy loop below reads the
                // count again inside the lock.
                process.specialFolderListCount = specialFolderListCount;

                process.PCFolderID = PCFolderID;
                process.ComputerSeq = ComputerSeq;
                process.downloadTempPath = downloadTempPath;
                process.uploadTempPath = uploadTempPath;
                process.logit = logit;
                process.logPath = logPath;



                process.sequenceID = sequenceID;
                process.stringProgKey = stringProgKey;
                process.userLanguage = userLanguage;

                process.stringManufacturer = stringManufacturer;
                process.stringSystemSerialNumber = stringSystemSerialNumber;
                process.stringUUID = stringUUID;
                process.stringProductName = stringProductName;
                process.eth0MACAddress = eth0MACAddress;

                process.packageDisplay = AAAprocess.packageDisplay;

                process.maxfilesize = AAAprocess.maxfilesize;
                // The message fields are renumbered as they are copied: `MSG4`, `MSG5`, `MSG7`,
                // `MSG9`, `MSG10` and `MSG11` become the process's `MSG1` through `MSG6`.
                process.MSG1 = MSG4;
                process.MSG2 = MSG5;
                process.MSG3 = MSG7;
                process.MSG4 = MSG9;
                process.MSG5 = MSG10;
                process.MSG6 = MSG11;
                process.MSG_Normal_CurrentPackage = MSG_Normal_CurrentPackage;
                process.MSG_Normal_CurrentPackage1 = MSG_Normal_CurrentPackage1;
                process.MSG_Normal_CurrentPackage2 = MSG_Normal_CurrentPackage2;
                process.lostFileList = lostFileList;
                process.BackupFolderName = backupFolderName;

                // `getAccountInfo` runs after all the account and endpoint fields above are set,
                // and before the folder lists are copied.
                process.getAccountInfo();

                // The folder lists are copied slot by slot into `process`'s existing arrays under
                // `locker1`, so `loadSyncRules` and `RemoveSpecialFolder` cannot change them
                // during the copy. The target arrays must be at least as long as each count, or an
                // index exception is thrown.
                lock (locker1)
                {
                    for (int i = 0; i < specialFolderListCount; i++)
                    {
                        process.specialFolderLocalPathList[i] = specialFolderLocalPathList[i];
                        process.specialFolderDisplayList[i] = specialFolderDisplayList[i];
                        process.specialFolderIDList[i] = specialFolderIDList[i];
                        process.specialFolderUserIDList[i] = specialFolderUserIDList[i];
                        process.specialFolderLastChangeSeq[i] = specialFolderLastChangeSeq[i];
                        process.specialFolderPrivilegeList[i] = specialFolderPrivilegeList[i];

                        process.specialFolderExtList[i] = specialFolderExtList[i];
                        process.specialFolderFileSizeLimitList[i] = specialFolderFileSizeLimitList[i];
                        process.specialFolderUnSyncList[i] = specialFolderUnSyncList[i];
                    }
                    process.backupFolderListCount = backupFolderListCount;

                    // Backup folders copy only four of their fields: path, display name, ID and
                    // last-change sequence.
                    for (int i = 0; i < backupFolderListCount; i++)
                    {
                        process.backupFolderLocalPathList[i] = backupFolderLocalPathList[i];

                        process.backupFolderDisplayList[i] = backupFolderDisplayList[i];

                        process.backupFolderIDList[i] = backupFolderIDList[i];

                        process.backupFolderLastChangeSeq[i] = backupFolderLastChangeSeq[i];
                    }

                    // Excluded backup folders use the same four fields as the backup list and are
                    // copied the same way, up to their own count.
                    process.backupExcludeFolderListCount = backupExcludeFolderListCount;

                    for (int i = 0; i < backupExcludeFolderListCount; i++)
                    {
                        process.backupExcludeFolderLocalPathList[i] = backupExcludeFolderLocalPathList[i];

                        process.backupExcludeFolderDisplayList[i] = backupExcludeFolderDisplayList[i];

                        process.backupExcludeFolderIDList[i] = backupExcludeFolderIDList[i];

                        process.backupExcludeFolderLastChangeSeq[i] = backupExcludeFolderLastChangeSeq[i];

                    }
                }

            }
        }
    }
}
