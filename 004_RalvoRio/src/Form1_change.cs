/*
 * Filters file-system notifications for created, changed, renamed and deleted items in the local
 * sync folders, then passes the remaining ones to processNow, to syncProcess1, or to a background
 * Lorravel.BulkProcess thread. Each handler, or the delete-plus-create pair that a cross-folder
 * rename is split into, first checks PCFolderID and the three selective-sync tests. It then
 * applies the event's own filters: the file being downloaded, System or temp items, token state
 * and setting_backupEnable. The change, rename and delete handlers share lastEvent and
 * lastEventTime, so the same path and event kind seen again within 0.1 second is dropped. Per-item
 * values such as PRESENTATION and FOLDER_ID are kept in hidden INI files under mirrorFolderPath,
 * written by setMirrorValue and read by getMirrorValue, and both must derive the same mirror key
 * from an item's parent path.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using log4net;

using System.Globalization;


namespace RalvoRio
{
	/// <summary>
	/// Form1 的摘要描述。
	/// </summary>
	public partial class Form1 : System.Windows.Forms.Form
	{
		#region -change-
        /// <summary>
        /// Passes a create notification through a chain of early exits. If it survives, processNow
        /// receives it with the "create" tag, unless syncProcess1.checkIsMoveEvent claims the path.
        /// Any exception from the chain is caught at the bottom and logged, so nothing propagates
        /// to the caller.
        /// </summary>
        private void fsw_Created(object sender, System.IO.FileSystemEventArgs e)
		{
            try
            {
                debugLog("INFO", "fsw_Created: " + e.FullPath);

                // Until PCFolderID holds a value, every create event is dropped here.
                if (PCFolderID == "")
                {
                    debugLog("INFO", "fsw_Created return: PCFolderID = null");
                    return;
                }
                

                // Each of the three selective checks returns true to mean skip, so items in
                // folders excluded by the sync, team or business rules never reach the later
                // gates.
                if (fsw_CheckSelective(e.FullPath))
                {
                    debugLog("INFO", "fsw_Created return:fsw_CheckSelective");
                    return;
                }
                if (fsw_CheckSelectiveTeam(e.FullPath))
                {
                    debugLog("INFO", "fsw_Created return:fsw_CheckSelectiveTeam");
                    return;
                }

                if (fsw_CheckSelectiveBusiness(e.FullPath))
                {
                    debugLog("INFO", "fsw_Created return:fsw_CheckSelectiveBusiness");
                    return;
                }

                // Events for the path held in syncProcess1.downloadFile_now are skipped. Both
                // sides are converted to '\' separators so the comparison also holds where the
                // platform separator is '/'.
                if (syncProcess1.downloadFile_now.Replace(Path.DirectorySeparatorChar, '\\') == e.FullPath.Replace(Path.DirectorySeparatorChar, '\\'))
                {
                    debugLog("INFO", "fsw_Created return:downloadFile_now");
                    return;
                }

                FileInfo file;
                string attTIME;
                string hashValue;

                // Failures in this block, such as a path that vanished before FileInfo read it,
                // are swallowed, and the gates below still run.
                try
                {
                    file = new FileInfo(e.FullPath);
                    // attTIME is the file's last UTC write time as whole seconds after
                    // unix_start_time, rounded by Convert.ToUInt64. A time before unix_start_time
                    // is negative, throws OverflowException and lands in the empty catch.
                    attTIME = System.Convert.ToString(System.Convert.ToUInt64((file.LastWriteTimeUtc - unix_start_time).TotalSeconds));
                    // The path and the seconds are joined without a separator, e.g.
                    // "C:\Sync\a.txt" with 1234 seconds gives "C:\Sync\a.txt1234". This is
                    // compared case-insensitively with getLastDownloadFile(), and a match ends the
                    // event.
                    hashValue = e.FullPath + attTIME;
                    if (hashValue.Replace(Path.DirectorySeparatorChar, '\\').ToLower().Equals(getLastDownloadFile().Replace(Path.DirectorySeparatorChar, '\\').ToLower()))
                    {
                        debugLog("INFO", "fsw_Created return: hashValue.ToLower() == getLastDownloadFile().ToLower()");
                        return;
                    }
                }
                catch { }

                // The event does not say whether the item is a file or a folder, so both are
                // tested on disk. An item that is neither is ignored.
                if (System.IO.File.Exists(e.FullPath))
                {
                    try
                    {
                        // A System file is reported to updateProblemFileList with "-20" and is not
                        // synced. The third argument starts true and is cleared when the path lies
                        // under mainSyncFolderPath or any special folder.
                        if ((System.IO.File.GetAttributes(e.FullPath) & System.IO.FileAttributes.System) == System.IO.FileAttributes.System)
                        {
                            bool runSystemAttSetHidden = true;
                            if (e.FullPath.ToLower(System.Globalization.CultureInfo.CurrentCulture).StartsWith(mainSyncFolderPath.ToLower(System.Globalization.CultureInfo.CurrentCulture)))
                            {//YSC only (Main無此限制 全部都要設S跟H屬性)
                                runSystemAttSetHidden = false;
                            }
                            // There is no break, so every special folder is tested; any single
                            // prefix match clears the flag.
                            for (int ispcnt = 0; ispcnt < specialFolderListCount; ispcnt++)
                            {//Main 跟 SP
                                if (e.FullPath.ToLower(System.Globalization.CultureInfo.CurrentCulture).StartsWith(specialFolderLocalPathList[ispcnt].ToLower(System.Globalization.CultureInfo.CurrentCulture)))
                                {
                                    runSystemAttSetHidden = false;
                                }
                            }

                            updateProblemFileList(e.FullPath, "-20", runSystemAttSetHidden);

                            debugLog("INFO", "fsw_Created return: FileAttributes.System file");
                            return;
                        }
                        else if (e.FullPath.EndsWith("info.eeesync"))
                        {
                            // Names ending in info.eeesync, which is the suffix of the mirror INI
                            // files setMirrorValue creates, are never synced.
                            return;
                        }
                    }
                    catch
                    {
                        // An attribute read that throws, for instance because the file was removed
                        // between Exists and GetAttributes, ends the event here.
                        debugLog("ERROR", "fsw_Created: Unexcepted Error.");
                        return;
                    }
                }
                else if (System.IO.Directory.Exists(e.FullPath))
                {
                    // System folders are skipped like System files, but without an
                    // updateProblemFileList report.
                    System.IO.DirectoryInfo di2 = new System.IO.DirectoryInfo(e.FullPath);
                    if ((di2.Attributes & System.IO.FileAttributes.System) == System.IO.FileAttributes.System)
                    {
                        debugLog("INFO", "fsw_Created return: FileAttributes.System folder");
                        return;
                    }
                }
                else
                {
                    // The item disappeared before it could be inspected, so the short-lived create
                    // is ignored.
                    debugLog("INFO", "fsw_Created return: else");
                    return;
                }

                // Hidden temp files as isOfficeTempFile defines them never reach sync. For "~"
                // names ending in .tmp this call waits 300 ms first.
                if (isOfficeTempFile(e.FullPath)) return;

                // Sync work needs stateAAA at VALID_TOKEN and setting_backupEnable equal to the
                // string "1". Any other value, including null, stops the event.
                if (!(stateAAA == STATEAAA.VALID_TOKEN))
                {
                    return;
                }

                if (setting_backupEnable != "1")
                {
                    return;
                }
                
                debugLog("INFO", "fsw_Created OP: " + e.FullPath);


                // When checkIsMoveEvent returns true the path is left to syncProcess1. Only
                // otherwise is processNow called with the "create" tag.
                if (syncProcess1.checkIsMoveEvent(e.FullPath))
                {
                    return;
                }
                else
                {
                    processNow(e.FullPath, false, "create");
                }
            }
            catch (Exception e2)
            {
                // Only the exception message is logged, not the stack trace.
                debugLog("EVENT", "created err: " + e2.Message);                
			}
        }
		#endregion -change-

		#region -change-
        /// <summary>
        /// Returns true when the first folder below mainSyncFolderPath in FPath is listed in
        /// SelectiveSyncRule, matched lowercased in the current culture. Paths outside
        /// mainSyncFolderPath, an empty or null rule set, and any exception all return false.
        /// </summary>
        private bool fsw_CheckSelective(String FPath)
        {
            try
            {
                if (SelectiveSyncRule == null) return false;
                if (SelectiveSyncRule.Count == 0) return false;//無規則要處理
                if (!FPath.ToLower(System.Globalization.CultureInfo.CurrentCulture).StartsWith(mainSyncFolderPath.ToLower(System.Globalization.CultureInfo.CurrentCulture))) return false;

                try
                {
                    //取得 FPath 的子目錄字串
                    string SubPath = FPath.Trim().Substring(mainSyncFolderPath.Trim().Length, FPath.Trim().Length - mainSyncFolderPath.Trim().Length).Replace(Path.DirectorySeparatorChar, '\\');
                    // Worked example: with mainSyncFolderPath "C:\Sync" and FPath
                    // "C:\Sync\Photos\2\a.jpg", the remainder "\Photos\2\a.jpg" loses its leading
                    // backslashes here and becomes "Photos\2\a.jpg". The cut below then keeps
                    // "Photos".
                    if (SubPath.StartsWith("\\"))
                    {
                        while (SubPath.StartsWith("\\"))
                        {
                            SubPath = SubPath.Substring(1, SubPath.Length - 1);
                        }
                    }
                    int x = 0;
                    x = SubPath.IndexOf("\\");
                    // A remainder with no further separator is kept whole. FPath equal to
                    // mainSyncFolderPath yields an empty segment.
                    if (x >= 0) SubPath = SubPath.Substring(0, x);

                    // The lookup key is lowercased in the current culture, so only rule keys
                    // stored in lowercase can ever match.
                    if (SelectiveSyncRule.ContainsKey(SubPath.ToLower(System.Globalization.CultureInfo.CurrentCulture))) return true;
                    return false;
                }
                catch
                {
                    return false;
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Runs the same first-segment lookup as fsw_CheckSelective, but against SelectiveTeamRule
        /// and mainLocalTeamFolderPath, without separator conversion. A path starting with
        /// mainLocalTeamFolderPath returns false before the lookup. For any other path, as many
        /// leading characters as mainLocalTeamFolderPath has are cut off, and the next segment is
        /// lowercased and looked up. A path shorter than that prefix throws inside Substring and
        /// returns false, and a null rule set or empty rule set also gives false.
        /// </summary>
        private bool fsw_CheckSelectiveTeam(String FPath)
        {
            try
            {
                if (SelectiveTeamRule == null) return false;
                if (SelectiveTeamRule.Count == 0) return false;
                if (FPath.ToLower(System.Globalization.CultureInfo.CurrentCulture).StartsWith(mainLocalTeamFolderPath.ToLower(System.Globalization.CultureInfo.CurrentCulture))) return false;
                try
                {
                    //取得 FPath 的子目錄字串
                    string SubPath = FPath.Trim().Substring(mainLocalTeamFolderPath.Trim().Length, FPath.Trim().Length - mainLocalTeamFolderPath.Trim().Length);
                    if (SubPath.StartsWith("\\"))
                    {
                        while (SubPath.StartsWith("\\"))
                        {
                            SubPath = SubPath.Substring(1, SubPath.Length - 1);
                        }
                    }
                    int x = 0;
                    x = SubPath.IndexOf("\\");
                    if (x >= 0) SubPath = SubPath.Substring(0, x);

                    if (SelectiveTeamRule.ContainsKey(SubPath.ToLower(System.Globalization.CultureInfo.CurrentCulture))) return true;
                    return false;
                }
                catch
                {
                    return false;
                }
            }
            catch { }
            return false;
        }

        

        /// <summary>
        /// Returns true when any entry of specialFolderUnSyncPathList occurs anywhere inside FPath,
        /// using case-sensitive, culture-aware IndexOf. The scan runs only when SelectiveTeamRule
        /// has entries and FPath is not under mainLocalBusinessFolderPath. A null SelectiveTeamRule
        /// throws into the outer catch and a null list into the inner one, and both give false.
        /// </summary>
        private bool fsw_CheckSelectiveBusiness(String FPath)
        {


            bool isMatch = false;
            try
            {
                if (SelectiveTeamRule.Count == 0) return false;
                if (FPath.ToLower(System.Globalization.CultureInfo.CurrentCulture).StartsWith(mainLocalBusinessFolderPath.ToLower(System.Globalization.CultureInfo.CurrentCulture))) return false;

                try
                {

                    foreach (string key in specialFolderUnSyncPathList)
                    {
                        if (FPath.IndexOf(key) >= 0)
                        {
                            isMatch = true;
                        }
                    }


                }
                catch
                {
                    return false;
                }
            }
            catch { }
            return isMatch;
        }

        /// <summary>
        /// Handles content changes. After gates like those of fsw_Created, it resolves the parent
        /// folder's FOLDER_ID from the mirror INI and starts a background
        /// BulkProcess.triggerProcess for the file. Folders can pass the gates, but nothing is
        /// started for them, because the final step runs only when a file exists at the path.
        /// </summary>
        private void fsw_Changed(object sender, System.IO.FileSystemEventArgs e)
        {
            try
            {                
                bool isMainSyncFolder = false;
                bool isBackupFolder = false;
                if (PCFolderID == "") return;
                if (fsw_CheckSelective(e.FullPath)) return;
                if (fsw_CheckSelectiveTeam(e.FullPath)) return;

                if (fsw_CheckSelectiveBusiness(e.FullPath)) return;//Combined with selectiveTeam

                if (syncProcess1.downloadFile_now.Replace(Path.DirectorySeparatorChar, '\\') == e.FullPath.Replace(Path.DirectorySeparatorChar, '\\'))
                {
                    return;
                }
                debugLog("INFO", "fsw_Changed:" + e.FullPath);

                FileInfo file;
                string attTIME;
                string hashValue;
                
                try
                {
                    file = new FileInfo(e.FullPath);
                    // Uses the same path-plus-seconds comparison with getLastDownloadFile() as
                    // fsw_Created. Errors, including OverflowException for times before
                    // unix_start_time, are ignored.
                    attTIME = System.Convert.ToString(System.Convert.ToUInt64((file.LastWriteTimeUtc - unix_start_time).TotalSeconds));
                    hashValue = e.FullPath + attTIME;

                    if (hashValue.Replace(Path.DirectorySeparatorChar, '\\').ToLower().Equals(getLastDownloadFile().Replace(Path.DirectorySeparatorChar, '\\').ToLower())) return;
                }
                catch { }

                if (System.IO.File.Exists(e.FullPath))
                {
                    try
                    {
                        // System files and mirror INI files are dropped silently here, without the
                        // updateProblemFileList report that fsw_Created makes.
                        if((System.IO.File.GetAttributes(e.FullPath) & System.IO.FileAttributes.System) ==System.IO.FileAttributes.System ) return;
                        else if (e.FullPath.EndsWith("info.eeesync")) return;
                    }
                    catch
                    {
                        debugLog("ERROR", "fsw_Changed: Unexcepted Error.");
                        return;
                    }
                }
                else if (System.IO.Directory.Exists(e.FullPath))
                {
                    System.IO.DirectoryInfo di2 = new System.IO.DirectoryInfo(e.FullPath);
                    if ((di2.Attributes & System.IO.FileAttributes.System) == System.IO.FileAttributes.System) return;
                }
                else return;


                if (isOfficeTempFile(e.FullPath)) return;

                if (!(stateAAA == STATEAAA.VALID_TOKEN))
                    return;

                if (setting_backupEnable != "1") return;
                // Paths ending in .awo, the mirror subfolder name that setMirrorValue uses, and
                // any path containing info.eeesync are also ignored.
                if (e.FullPath.Contains("info.eeesync") || e.FullPath.EndsWith(".awo")) return;

                // Only paths under the main sync folder, a special folder or a backup folder go
                // on. The backup loop runs last, so a path matching both the main folder and a
                // backup folder is treated as backup here.
                if (e.FullPath.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                    isMainSyncFolder = true;

                for (int ispcnt = 0; ispcnt < specialFolderListCount; ispcnt++)
                {
                    if (e.FullPath.ToLower().StartsWith(specialFolderLocalPathList[ispcnt].ToLower()))
                    {
                        isMainSyncFolder = true;
                        break;
                    }
                }
                
                for (int ibpcnt = 0; ibpcnt < backupFolderListCount; ibpcnt++)
                {
                    if (e.FullPath.ToLower().StartsWith(backupFolderLocalPathList[ibpcnt].ToLower()))
                    {
                        isMainSyncFolder = true;
                        isBackupFolder = true;
                        break;
                    }
                }

                if (!isMainSyncFolder)
                    return;

                string folderID = "";

                // A new BulkProcess is built for every change event and given the form's settings
                // field by field. initBulkProcess then receives handleAAA and the instance before
                // any trigger fields are set.
                Lorravel.BulkProcess BP_Tr = new Lorravel.BulkProcess(ref OBPD, ref SURL1);
                BP_Tr.languageString = languageString;
                BP_Tr.Business_BusinessFolderPath = Business_BusinessFolderPath;
                BP_Tr.inlastCommand = inlastCommand;
                // If the wording lookup throws, the fallback "Non-existent" is used. The
                // over-limit wording below has no such fallback, so a throw there ends the event
                // in the outer catch.
                try
                {
                    BP_Tr.strNotExist = replaceLanguage_GetWording("collaboration_non_existent");
                }
                catch
                {
                    BP_Tr.strNotExist = "Non-existent";
                }
                BP_Tr.PrivateCollaborationEnable = PrivateCollaborationEnable;		//private cloud form other file
                BP_Tr.PrivateOpenIDLogin = PrivateOpenIDLogin;						//private cloud form other file
                BP_Tr.HomeCloud_isHomeCloud = HomeCloud_isHomeCloud;				//private cloud form other file
                BP_Tr.MaxReplaceKeyLength = MaxReplaceKeyLength;					//private cloud form other file
                BP_Tr.ReplaceKeyPreFixLength = ReplaceKeyPreFixLength;				//private cloud form other file
                BP_Tr.strWorkID = strWorkID;
                BP_Tr.strProductFullName = strProductFullName;
                BP_Tr.strPanelAPFileName = strPanelAPFileName;
                BP_Tr.strProductName = strProductName;
                BP_Tr.stringProgKey = stringProgKey;
                BP_Tr.inMainLocalCollaborationPath = mainLocalCollaborationPath;
                BP_Tr.inMainLocalTeamFolderPath = mainLocalTeamFolderPath;
                BP_Tr.strEventType = "change";
                BP_Tr.strErrMsg242 = replaceLanguage_GetWording("collaboration_over_limit");
                initBulkProcess(handleAAA, BP_Tr);

                // FOLDER_ID is looked up for the file's parent directory, which getFolderID reads
                // from the mirror of that directory's own parent. An empty result or
                // "system.notfund" ends the event.
                folderID = getFolderID(System.IO.Path.GetDirectoryName(e.FullPath), isBackupFolder);
                if (folderID == "" || folderID == "system.notfund") return;

                if (File.Exists(e.FullPath))
                {
                    // PRESENTATION is reset to "0" before the duplicate check, so even a
                    // suppressed duplicate rewrites it.
                    setPresentation(e.FullPath,"0", isBackupFolder);
                    // Ticks are 100 ns, so 1000 * 1000 ticks is 0.1 s. A CHANGE or CREATE entry
                    // for the same path newer than that ends the event. For example, a second
                    // change 40 ms after the first is dropped, while one after 150 ms runs.
                    if (lastEvent == ("CHANGE|" + e.FullPath) && (System.DateTime.Now.Ticks - lastEventTime) < 1000 * 1000) return;
                    if (lastEvent == ("CREATE|" + e.FullPath) && (System.DateTime.Now.Ticks - lastEventTime) < 1000 * 1000) return;
                    lastEvent = ("CHANGE|" + e.FullPath);
                    lastEventTime = System.DateTime.Now.Ticks;
                    BP_Tr.triggerfullPath = e.FullPath;
                    BP_Tr.triggerParentFolderID = folderID;
                    BP_Tr.triggerBackupStatus = isBackupFolder;
                    // triggerProcess runs on a background thread, so the handler returns at once
                    // and the thread does not keep the process alive at exit. All trigger fields
                    // must be set before Start.
                    System.Threading.Thread executeThread = new System.Threading.Thread(new System.Threading.ThreadStart(BP_Tr.triggerProcess));
                    executeThread.IsBackground = true;
                    executeThread.Start();
                }
            }
            catch (Exception e2)
            {
                debugLog("EVENT", "change err:" + e2.Message);
            }
        }
        #endregion -change-
        #region rename
        /// <summary>
        /// Routes a rename by the shape of the two paths. A cross-directory move becomes a delete
        /// plus a create. A rename that leaves a file at the old path, or that starts from a hidden
        /// temp file, goes to processNow under the old path. An ordinary rename under a sync folder
        /// goes to syncProcess1.renameProcess, and renaming the main sync folder itself exits the
        /// application.
        /// </summary>
        private void fsw_Renamed(object sender, System.IO.RenamedEventArgs e)
		{
            try
            {
                // Under Mono a move into another folder comes as one rename; Windows raises it as a delete and a create.
                if (Path.GetDirectoryName(e.OldFullPath) != Path.GetDirectoryName(e.FullPath))
                {
                    // The synthetic events rebuild each path from its directory and file name, so
                    // the delete handler sees the old full path and the create handler the new
                    // one.
                    fsw_Deleted(sender, new FileSystemEventArgs(WatcherChangeTypes.Deleted, Path.GetDirectoryName(e.OldFullPath), Path.GetFileName(e.OldFullPath)));
                    fsw_Created(sender, new FileSystemEventArgs(WatcherChangeTypes.Created, Path.GetDirectoryName(e.FullPath), Path.GetFileName(e.FullPath)));
                    return;
                }
                if (PCFolderID == "") return;
                if (fsw_CheckSelective(e.FullPath)) return;
                if (fsw_CheckSelectiveTeam(e.FullPath)) return;
                if (fsw_CheckSelectiveBusiness(e.FullPath)) return;
                if (ShowAllLog) debugLog("INFO", "fsw_Renamed :" + e.FullPath);

                //  是自己人的改名，就離開囉
                if (syncProcess1.isScanServerMove(e.FullPath))
                {
                    debugLog("INFO", "fsw_Renamed isScanServerMove, pass it!");
                    return;
                }

                
                // When a file still exists at the old path, processNow receives the old path with
                // the "rename" tag, and the new path is not examined further.
                if (System.IO.File.Exists(e.OldFullPath))
                {
                    debugLog("INFO", "fsw_Renamed: processNow passed.");

                    if (!(stateAAA == STATEAAA.VALID_TOKEN))
                        return;					

                    if (setting_backupEnable != "1")
                        return;

                    debugLog("INFO", "fsw_Renamed");
                    processNow(e.OldFullPath, false, "rename");
                    debugLog("INFO", "fsw_Renamed exit OldFullPath exist:" + e.FullPath);
                    return;
                }
                else if (isOfficeTempFile(e.OldFullPath) && System.IO.File.Exists(e.FullPath))
                {
                    // A hidden temp file renamed onto a file that exists is also sent to
                    // processNow under the old temp path, after the same token and backup gates.
                    debugLog("INFO", "e.OldFullPath:" + e.OldFullPath);
                    debugLog("INFO", "e.FullPath:" + e.FullPath);
                    debugLog("INFO", "fsw_Renamed: processNow passed2.");

                    if (!(stateAAA == STATEAAA.VALID_TOKEN))
                        return;

                    if (setting_backupEnable != "1")
                        return;
                    processNow(e.OldFullPath, false, "rename");
                    debugLog("INFO", "fsw_Renamed exit isOfficeTempFile:" + e.FullPath);
                    return;
                }

                // From here on the new path is checked like a create: System items and mirror INI
                // files are skipped, and an item that is gone ends the event.
                if (System.IO.File.Exists(e.FullPath))
                {
                    try
                    {
                        if ((System.IO.File.GetAttributes(e.FullPath) & System.IO.FileAttributes.System) == System.IO.FileAttributes.System) return;
                        else if (e.FullPath.EndsWith("info.eeesync")) return;
                    }
                    catch
                    {
                        debugLog("ERROR", "fsw_Renamed: Unexcepted Error.");
                        return;
                    }
                }
                else if (System.IO.Directory.Exists(e.FullPath))
                {
                    System.IO.DirectoryInfo di2 = new System.IO.DirectoryInfo(e.FullPath);
                    if ((di2.Attributes & System.IO.FileAttributes.System) == System.IO.FileAttributes.System) return;
                }
                else
                {
                    debugLog("INFO", "fsw_Renamed exit 1:" + e.FullPath);
                    return;
                }

                if (isOfficeTempFile(e.FullPath))
                {
                    debugLog("INFO", "fsw_Renamed exit 2:" + e.FullPath);
                    return;
                }

                bool isMainSyncFolder = false;
                bool isBackupFolder = false;

                if (!(stateAAA == STATEAAA.VALID_TOKEN))
                    return;					

                if (setting_backupEnable != "1")
                {
                    debugLog("INFO", "fsw_Renamed exit 3:" + e.FullPath);
                    return;
                }

                // The three comparisons catch the main sync folder itself with or without a
                // trailing backslash on either side. Application.Exit returns to this handler,
                // which then leaves through the return below.
                if (e.FullPath.ToLower() == mainSyncFolderPath.ToLower() ||
                    e.FullPath.ToLower() == mainSyncFolderPath.ToLower() + "\\" ||
                    e.FullPath.ToLower() + "\\" == mainSyncFolderPath.ToLower())
                {
                    debugLog("INFO", "fsw_Renamed exit 4:mainSyncFolderPath Rename!! end ap!!");
                    debugLog("Error", "F1 fsw_Renamed End App1");
                    System.Windows.Forms.Application.Exit();//還沒安裝楨錯工具前，先暫時這樣
                    return;
                }

                // The classification order differs from fsw_Changed. Backup folders are tested
                // first, and a later match on the main or a special folder clears isBackupFolder,
                // so main and special folders take precedence.
                for (int ibpcnt = 0; ibpcnt < backupFolderListCount; ibpcnt++)
                {
                    if (e.FullPath.ToLower().StartsWith(backupFolderLocalPathList[ibpcnt].ToLower()))
                    {
                        isMainSyncFolder = true;
                        isBackupFolder = true;
                        break;
                    }
                }
                if (e.FullPath.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                {
                    isBackupFolder = false;
                    isMainSyncFolder = true;
                    // A rename under the main sync folder that isScanServerMove does not report
                    // sets syncProcess1.dropSyncFromServer.
                    if (!syncProcess1.isScanServerMove(e.FullPath)) syncProcess1.dropSyncFromServer = true;
                }
                for (int ispcnt = 0; ispcnt < specialFolderListCount; ispcnt++)
                {
                    if (e.FullPath.ToLower().StartsWith(specialFolderLocalPathList[ispcnt].ToLower()))
                    {
                        isMainSyncFolder = true;
                        isBackupFolder = false;
                        break;
                    }
                }

                if (!isMainSyncFolder)
                {
                    debugLog("INFO", "fsw_Renamed exit 4:" + e.FullPath);
                    return;
                }
                // A repeated RENAME for the same new path within 0.1 s (1000 * 1000 ticks of 100
                // ns) is dropped. Unlike in fsw_Changed, a CREATE entry does not suppress a
                // rename.
                if (lastEvent == ("RENAME|" + e.FullPath) && (System.DateTime.Now.Ticks - lastEventTime) < 1000 * 1000) return;
                lastEvent = ("RENAME|" + e.FullPath);
                lastEventTime = System.DateTime.Now.Ticks;

                debugLog("EVENT", "rename event:" + e.FullPath);
                setPresentation(e.FullPath, "0", isBackupFolder);
                // renameProcess takes the new path first and the old path second.
                syncProcess1.renameProcess(e.FullPath,e.OldFullPath,isBackupFolder);                
            }
            catch (Exception e2) { debugLog("EVENT", "rename err:" + e2.Message); }
        }

        /// <summary>
        /// Handles deletions. Because a deleted item is normally gone, classification uses path
        /// prefixes only, not attributes. A path that still exists is treated separately and is
        /// processed only when it equals a special folder path exactly.
        /// </summary>
        private void fsw_Deleted(object sender, System.IO.FileSystemEventArgs e)
        {
            try
            {
                if (PCFolderID == "") return;
                if (fsw_CheckSelective(e.FullPath)) return;
                if (fsw_CheckSelectiveTeam(e.FullPath)) return;
                if (fsw_CheckSelectiveBusiness(e.FullPath)) return;//專案不處理刪除指標

                // 是自己人的刪除，就離開囉
                if (syncProcess1.isScanServerDelete(e.FullPath))
                {
                    debugLog("INFO", "fsw_Deleted isScanServerDelete, pass it!");
                    return;
                }

                System.IO.DirectoryInfo di, diSys;
                if (System.IO.Directory.Exists(e.FullPath))
                {
                    di = new System.IO.DirectoryInfo(e.FullPath);
                    diSys = new System.IO.DirectoryInfo(mainSyncFolderPath);
                    if (di.FullName == diSys.FullName && di.Parent == diSys.Parent)
                    {
                        debugLog("EVENT", "Ignore delete event for mainSyncFolder!");
                        return;
                    }
                }

                if (!(stateAAA == STATEAAA.VALID_TOKEN))
                    return;

                if (setting_backupEnable != "1")
                    return;

                // A path that exists again after a delete event returns here. Only an exact,
                // case-sensitive match with an entry of specialFolderLocalPathList reaches
                // processNow with "delete". The loop walks the whole array by Length, not by
                // specialFolderListCount.
                if (System.IO.File.Exists(e.FullPath) || System.IO.Directory.Exists(e.FullPath))
                {
                    bool isSpecialDelete = false;
                    for (int ifcnt = 0; ifcnt < specialFolderLocalPathList.Length; ifcnt++)
                    {
                        if (e.FullPath == specialFolderLocalPathList[ifcnt])
                        {
                            isSpecialDelete = true;
                            break;
                        }
                    }

                    if (isSpecialDelete)
                        processNow(e.FullPath, false, "delete");
                    return;
                }

                bool isMainSyncFolder = false;
                bool isBackupFolder = false;

                // Mirror INI files and .awo paths are skipped before classification.
                if (e.FullPath.Contains("info.eeesync") || e.FullPath.EndsWith(".awo")) return;

                // Same order as fsw_Renamed: backup folders first, then main and special folders
                // override them. A delete under the main folder that isScanServerDelete does not
                // report sets dropSyncFromServer.
                for (int ibpcnt = 0; ibpcnt < backupFolderListCount; ibpcnt++)
                {
                    if (e.FullPath.ToLower().StartsWith(backupFolderLocalPathList[ibpcnt].ToLower()))
                    {
                        isMainSyncFolder = true;
                        isBackupFolder = true;
                        break;
                    }
                }
                if (e.FullPath.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                {
                    isBackupFolder = false;
                    isMainSyncFolder = true;
                    if (!syncProcess1.isScanServerDelete(e.FullPath)) syncProcess1.dropSyncFromServer = true;
                }
                for (int ispcnt = 0; ispcnt < specialFolderListCount; ispcnt++)
                {
                    if (e.FullPath.ToLower().StartsWith(specialFolderLocalPathList[ispcnt].ToLower()))
                    {
                        isMainSyncFolder = true;
                        isBackupFolder = false;
                        break;
                    }
                }

                if (!isMainSyncFolder) return;

                // A repeated DELETE for the same path within 0.1 s is dropped. deleteProcess then
                // receives the path and whether it lies under a backup folder.
                if (lastEvent == ("DELETE|" + e.FullPath) && (System.DateTime.Now.Ticks - lastEventTime) < 1000 * 1000) return;
                lastEvent = ("DELETE|" + e.FullPath);
                lastEventTime = System.DateTime.Now.Ticks;
                debugLog("EVENT", "delete event:" + e.FullPath);
                syncProcess1.deleteProcess(e.FullPath, isBackupFolder);
            }
            catch (Exception e2) { debugLog("EVENT", "delete err:" + e2.Message); }
        }

        /// <summary>
        /// Ends the application when mainSyncFolderPath is missing on disk and does nothing
        /// otherwise. Application.Exit returns to the caller, so code after this call keeps
        /// running.
        /// </summary>
        public void checkMainSyncFolderExist()
        {
            if(!System.IO.Directory.Exists(mainSyncFolderPath))
            {
                debugLog("INFO", "checkMainSyncFolderExist exit :" + mainSyncFolderPath + " not exist!!");
                debugLog("Error", "F1 checkMainSyncFolderExist End App");
                System.Windows.Forms.Application.Exit();//還沒安裝楨錯工具前，先暫時這樣
            }
        }
		#endregion rename
        #region get-hash-value-of-the-informant-file
        /// <summary>
        /// Returns true for existing hidden files whose lowercased extension is .tmp or .doc.
        /// Missing files, visible files and any read error give false. For names starting with "~"
        /// and ending in .tmp, the calling handler is blocked for 300 ms on every call.
        /// </summary>
        private bool isOfficeTempFile(string path)
        {
            path = path.ToLower();
            try
            {
                if (File.Exists(path))
                {
                    if (Path.GetExtension(path) == ".tmp")
                    {
                        if (Path.GetFileName(path).StartsWith("~"))
                            System.Threading.Thread.Sleep(300);//先暫停.3秒，防止太快拿不到隱藏屬性
                    }
                    if ((System.IO.File.GetAttributes(path) & System.IO.FileAttributes.Hidden) == System.IO.FileAttributes.Hidden)
                    {
                        if (Path.GetExtension(path) == ".tmp") return true;
                        if (Path.GetExtension(path) == ".doc") return true;
                    }
                }
                return false;
            }
            catch { 
				debugLog("INFO", "try catch"); 
				return false; 
			}
        }
        #endregion get-hash-value-of-the-informant-file

		#region -get/set path-
		#region -get-path-
        /// <summary>
        /// Reads the PRESENTATION entry for the item from its parent folder's mirror INI.
        /// getMirrorValue returns "" on any failure.
        /// </summary>
        private string getPresentation(string fileFullPath, bool isBackup)
        {
            string presentation = "";
            presentation = getMirrorValue("PRESENTATION", fileFullPath, isBackup);
            return presentation;
        }

        /// <summary>
        /// Reads one string value from the per-user Stat\&lt;key&gt; registry path. It returns ""
        /// if anything throws, including a cast of a non-string value. If the value name is
        /// missing, GetValue's null is kept by the cast and returned.
        /// </summary>
        private string getOnProcessingFileValue(string key, string name)
        {
            Microsoft.Win32.RegistryKey setting;
            string value = "";
            try
            {
				setting = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\Stat\\" + key));
                value = (string)setting.GetValue(name);
            }
            catch { }

            setting = null;
            return value;
        }

        #endregion -get-path-		
		#region -set path-
        /// <summary>
        /// Writes PRESENTATION into the mirror INI of the item's parent folder; the change and
        /// rename handlers store "0" here.
        /// </summary>
        private void setPresentation(string fileFullPath, string presentation, bool isBackup)
        {
            setMirrorValue("PRESENTATION", fileFullPath, presentation, isBackup);
        }

        #endregion -set path-
        #endregion -get/set path-

        #region -set key&value to registry-		
		#region -set mirror/ osync value-
        /// <summary>
        /// Stores value under section and the item's escaped name, in the INI that mirrors the
        /// item's parent folder. On first use it creates the Hidden|System mirror folder, its .awo
        /// subfolder and the INI file. The INI sits at mirrorFolderPath\&lt;parent
        /// key&gt;\.awo\&lt;userID&gt;_-10000_info.eeesync, and getMirrorValue must build the same
        /// path to read it back. Every failure is logged or swallowed, so nothing throws to the
        /// caller.
        /// </summary>
        private void setMirrorValue(string section, string key, string value, bool isBackup)
        {
            try
            {
                // A blank key stops here. A null key throws on Trim and is logged by the outer
                // catch.
                if (string.IsNullOrEmpty(key.Trim())) return;

                // The parent key is the parent folder path without colons, e.g.
                // "C:\Sync\Docs\a.txt" gives "C\Sync\Docs". If it is longer than
                // MaxReplaceKeyLength, its first ReplaceKeyPreFixLength characters are lowercased
                // in MirrorReplaceKeyDeCulture, hashed with CRC32 over their UTF-16 bytes, and
                // replaced by the decimal hash plus "_". With a prefix length of 10,
                // "C\Sync\Docs\Deep" would become "<crc>_s\Deep".
                string fullPathHash = FSIO_GetFItemParentFolderPath(key).Replace(":", "");
                if (fullPathHash.Length > MaxReplaceKeyLength)
                    fullPathHash = Convert.ToString(Obsaza.Utility.CRC32.CalcCRC32Byte(System.Text.Encoding.Unicode.GetBytes(fullPathHash.Substring(0, ReplaceKeyPreFixLength).ToLower(MirrorReplaceKeyDeCulture)))) + "_" + fullPathHash.Substring(ReplaceKeyPreFixLength);

                // The PCFolderID check comes after the key derivation, so an empty or "NOT_EXIST"
                // PCFolderID still pays for the hash but writes nothing.
                if (PCFolderID == "" || PCFolderID == "NOT_EXIST") return;


                string pathKey;
                string infoPath = "";
                DirectoryInfo dirInfoTarget;
                FileStream filestream;
                Obsaza.Utility.IniFile IF;

                if (isBackup)
                    infoPath = mirrorFolderPath + "\\" + fullPathHash + "\\.awo\\" + userID + "_-10000_info.eeesync";
                else
                    infoPath = mirrorFolderPath + "\\" + fullPathHash + "\\.awo\\" + userID + "_-10000_info.eeesync";

                // On the first write for a parent folder, each missing level is created and marked
                // Hidden|System, and then the INI file is created with two leading bytes before
                // the INI helper writes to it. A failed create or attribute change logs and
                // returns without storing the value.
                if (!System.IO.File.Exists(infoPath))
                {
                    if (!Directory.Exists(mirrorFolderPath + "\\" + fullPathHash))
                    {
                        Directory.CreateDirectory(mirrorFolderPath + "\\" + fullPathHash);
                        dirInfoTarget = new DirectoryInfo(mirrorFolderPath + "\\" + fullPathHash);
                        dirInfoTarget.Attributes = System.IO.FileAttributes.Hidden | System.IO.FileAttributes.System;
                        dirInfoTarget = null;
                    }


                    if (!Directory.Exists(mirrorFolderPath + "\\" + fullPathHash + "\\.awo"))
                    {
                        Directory.CreateDirectory(mirrorFolderPath + "\\" + fullPathHash + "\\.awo");
                        dirInfoTarget = new DirectoryInfo(mirrorFolderPath + "\\" + fullPathHash + "\\.awo");
                        dirInfoTarget.Attributes = System.IO.FileAttributes.Hidden | System.IO.FileAttributes.System;
                        dirInfoTarget = null;
                    }

                    try
                    {
                        filestream = System.IO.File.Create(infoPath);
                        filestream.WriteByte(255);
                        filestream.WriteByte(254);
                        filestream.Close();
                    }
                    catch
                    {
                        debugLog("ERROR", "Create Error");
                        return;
                    }

                    try
                    {
                        System.IO.File.SetAttributes(infoPath, System.IO.FileAttributes.Hidden | System.IO.FileAttributes.System);
                    }
                    catch
                    {
                        debugLog("ERROR", "SetAttributes Error");
                        return;
                    }
                }

                IF = new Obsaza.Utility.IniFile(infoPath);
                pathKey = IF.IniReadValue("PATHKEY", "PATHKEY");


                // PATHKEY records the parent folder path once. An empty value, as in a freshly
                // created file, is filled with the escaped parent path plus a trailing backslash,
                // unless the path already ends in ":\".
                if (pathKey.Equals(""))
                {
                    IF = null;
                    IF = new Obsaza.Utility.IniFile(infoPath);
                    string pathKeyText = "";
                    pathKeyText = FSIO_GetFItemParentFolderPath(key);

                    // Escaping keeps INI syntax characters out of keys and values, e.g. "a=b[1]"
                    // becomes "a*?b*<1*>". getMirrorValue reverses these three pairs for PATHKEY,
                    // so both sides must use the same mapping.
                    pathKeyText = pathKeyText.Replace("=", "*?");
                    pathKeyText = pathKeyText.Replace("[", "*<");
                    pathKeyText = pathKeyText.Replace("]", "*>");

                    if (pathKeyText.EndsWith(":\\"))
                        IF.IniWriteValue("PATHKEY", "PATHKEY", pathKeyText); // 如果是Root D:\則不用加入路徑
                    else
                        IF.IniWriteValue("PATHKEY", "PATHKEY", pathKeyText + "\\");
                }

                string fileName = "";
                fileName = FSIO_GetFItemName(key);

                fileName = fileName.Replace("=", "*?");
                fileName = fileName.Replace("[", "*<");
                fileName = fileName.Replace("]", "*>");

                // Any backslash left in the name is stripped, so the INI key is always a single
                // name.
                fileName = fileName.Replace("\\", "");
                // An empty or null value is passed to the INI writer as null rather than as an
                // empty string.
                if (string.IsNullOrEmpty(value))
                {
                    IF.IniWriteValue(section, fileName, null);
                }
                else
                {
                    IF.IniWriteValue(section, fileName, value);
                }
                IF = null;
            }
            catch (Exception exp)
            {
                debugLog("ERROR", "setMirrorValue error, message = " + exp.Message + ", stack trace = " + exp.StackTrace);
            }
        }

		#endregion -set mirror-
        #region FSIO
        /// <summary>
        /// Returns the parent folder of inPath in '\' form, without the trailing separator.
        /// Existing items use Directory.GetParent; a missing item is cut at its last backslash,
        /// e.g. "C:\Sync\Docs\" becomes "C:\Sync\Docs" and then "C:\Sync". A missing path with no
        /// backslash throws in Substring and comes back only trimmed and converted. A null inPath
        /// gives "".
        /// </summary>
        internal static string FSIO_GetFItemParentFolderPath(string inPath)
        {
            string path = "";
            try
            {
                // In the '\' form whether the item exists or not (listings and GetParent give '/' under Mono).
                path = inPath.Replace(Path.DirectorySeparatorChar, '\\');
                if (path.EndsWith("\\"))
                {
                    path = path.Substring(0, path.Length - 1);
                }
                if (File.Exists(path) || System.IO.Directory.Exists(path))
                {
                    path = System.IO.Directory.GetParent(path).FullName.Replace(Path.DirectorySeparatorChar, '\\');
                }
                else
                {   // 上層目錄不存在
                    path = path.Substring(0, path.LastIndexOf("\\"));
                }
            }
            catch
            {
            }
            return path;
        }

        /// <summary>
        /// Returns the last name in inPath. A file gives its file name, a folder gives the text
        /// after its parent's full path, and a missing item gives the text after its last
        /// backslash, e.g. "C:\Sync\Docs\" gives "Docs". A missing item with no backslash returns
        /// the whole string, because LastIndexOf gives -1 and the cut starts at 0.
        /// </summary>
        internal static string FSIO_GetFItemName(string inPath)
        {
            string path = "";
            try
            {
                path = inPath.Replace(Path.DirectorySeparatorChar, '\\');
                if (path.EndsWith("\\"))
                {// 是某目錄的根目錄
                    path = path.Substring(0, path.Length - 1);
                }
                if (File.Exists(path))
                {
                    path = System.IO.Path.GetFileName(path);
                }
                else if (System.IO.Directory.Exists(path))
                {
                    try
                    {
                        path = path.Substring(System.IO.Directory.GetParent(path).FullName.Length + 1);
                    }
                    catch { }
                }
                else
                {   // 上層目錄不存在
                    path = path.Substring(path.LastIndexOf("\\") + 1);
                }
            }
            catch
            {

            }
            return path;
        }
        #endregion

        /// <summary>
        /// Reads FOLDER_ID for a folder from the mirror of the folder's own parent, keyed by the
        /// folder name. For example, "C:\Sync\Docs" is looked up as the entry "Docs" in the INI for
        /// "C:\Sync".
        /// </summary>
        private string getFolderID(string folderFullPath, bool isBackup)
        {
            return getMirrorValue("FOLDER_ID", folderFullPath, isBackup);
        }

        /// <summary>
        /// Reads a section/name value from the item's parent-folder mirror INI. It returns "" when
        /// PCFolderID is unset or "NOT_EXIST", when the INI is missing, when the stored PATHKEY
        /// does not cover the item, or when anything throws. On the way it repairs PATHKEY values
        /// that lack a trailing backslash.
        /// </summary>
        private string getMirrorValue(string section, string key, bool isBackup)
        {
            // A .awo folder beside the item that carries the System attribute is deleted
            // recursively before the lookup, and delete failures are ignored.
            string PPPath = System.IO.Path.GetDirectoryName(key) + "\\.awo";
            string PKey = FSIO_GetFItemParentFolderPath(key).Replace(":", "");

            try
            {
                if (System.IO.Directory.Exists(PPPath))
                {
                    DirectoryInfo diPP = new DirectoryInfo(PPPath);
                    if ((diPP.Attributes & System.IO.FileAttributes.System) == System.IO.FileAttributes.System)
                    {
                        try {
                            System.IO.Directory.Delete(PPPath, true);
                        }
                        catch{}
                    }
                }
                // This is the same over-length hashing as in setMirrorValue; if the two ever
                // differ, reads stop finding what writes stored.
                if (PKey.Length > MaxReplaceKeyLength)
                    PKey = Convert.ToString(Obsaza.Utility.CRC32.CalcCRC32Byte(System.Text.Encoding.Unicode.GetBytes(PKey.Substring(0, ReplaceKeyPreFixLength).ToLower(MirrorReplaceKeyDeCulture)))) + "_" + PKey.Substring(ReplaceKeyPreFixLength);
            }
            catch(Exception exp)
            {
                debugLog("ERROR", "getMirrorValue error, message = " + exp.Message + ", stack trace = " + exp.StackTrace);
                return "";            
            }
            
            if (PCFolderID == "" || PCFolderID == "NOT_EXIST") return "";
            try
            {
                string cpath;
                string PMirPath = "";
                Obsaza.Utility.IniFile stat;
                if (isBackup)	
                    PMirPath = mirrorFolderPath + "\\" + PKey + "\\.awo\\" + userID + "_-10000_info.eeesync";
                else
                    PMirPath = mirrorFolderPath + "\\" + PKey + "\\.awo\\" + userID + "_-10000_info.eeesync";

                if (!File.Exists(PMirPath)) { return ""; }
                
                stat = new Obsaza.Utility.IniFile(PMirPath);   // 尋找資料夾的鏡相檔

                /******************如果Path Key的值為D:時，修正因程式bug遺留的情況，移除所有的內容*************/
                cpath = stat.IniReadValue("PATHKEY", "PATHKEY");
                
                // The INI escaping is undone only for PATHKEY. Names are compared in their
                // escaped, stored form.
                cpath = cpath.Replace("*?", "=");
                cpath = cpath.Replace("*<", "[");
                cpath = cpath.Replace("*>", "]");
                
                // A PATHKEY without a trailing backslash, including an empty one, is rewritten
                // with one, and every value in FILE_MODIFIEDTIME, PRESENTATION, FILE_ID and
                // FOLDER_ID is blanked.
                if (!cpath.EndsWith("\\"))
                {
                    debugLog("INFO", "clear All Pathkay=" + cpath);
                    stat.IniWriteValue("PATHKEY", "PATHKEY", cpath + "\\");

                    List<string> Keys;
                    Keys = stat.IniGetKeys("FILE_MODIFIEDTIME");
                    for (int tcnt = 0; tcnt < Keys.Count; tcnt++)
                    {
                        stat.IniWriteValue("FILE_MODIFIEDTIME", Keys[tcnt], "");
                    }
                    Keys = stat.IniGetKeys("PRESENTATION");
                    for (int tcnt = 0; tcnt < Keys.Count; tcnt++)
                    {
                        stat.IniWriteValue("PRESENTATION", Keys[tcnt], "");
                    }
                    Keys = stat.IniGetKeys("FILE_ID");
                    for (int tcnt = 0; tcnt < Keys.Count; tcnt++)
                    {
                        stat.IniWriteValue("FILE_ID", Keys[tcnt], "");
                    }
                    Keys = stat.IniGetKeys("FOLDER_ID");
                    for (int tcnt = 0; tcnt < Keys.Count; tcnt++)
                    {
                        stat.IniWriteValue("FOLDER_ID", Keys[tcnt], "");
                    }
                }
                /**********end***************************************/

                string replacedKey = ""; // 取換值的key
                replacedKey = FSIO_GetFItemName(key);

                replacedKey = replacedKey.Replace("=", "*?");
                replacedKey = replacedKey.Replace("[", "*<");
                replacedKey = replacedKey.Replace("]", "*>");

                /****************增加路徑是否嚴密防錯***************/
                string emergencyCpath = key;
                // The check path is the item's parent plus its escaped name in lowercase, e.g.
                // "c:\sync\docs\a.txt". With PATHKEY "C:\Sync\Docs\" lowercased to
                // "c:\sync\docs\", the prefix test passes and the value read is returned.
                emergencyCpath = FSIO_GetFItemParentFolderPath(key) + "\\" + replacedKey;
                emergencyCpath = emergencyCpath.ToLower();
                cpath = cpath.ToLower();
                
                string fileID;

                fileID = stat.IniReadValue(section, replacedKey);

                // When PATHKEY names another folder, for example one that maps to the same mirror
                // key, PATHKEY is emptied so the next setMirrorValue records the current folder.
                // "" is returned even though a value was read.
                if (!emergencyCpath.StartsWith(cpath))
                {
                    debugLog("INFO", "Clear Pathkey: pathkey=" + cpath + ", tempKey2=" + emergencyCpath);
                    stat.IniWriteValue("PATHKEY", "PATHKEY", "");
                    stat = null;
                    return "";
                }
                /**********end******************************/
                
                stat = null;
                return fileID;
            }
            catch (Exception exp)
            {
                debugLog("ERROR", "program error, message = " + exp.Message + ", stack trace = " + exp.StackTrace);
                return "";
            }
        }


    #endregion -set key&value to registry-

        #region -SetHasBackupNowItem/need reload event-
        /// <summary>
        /// Writes DBNeedReload under the user's BackupSetting registry path. Any exception is
        /// swallowed, so callers get no sign that the write failed.
        /// </summary>
        private void setDBNeedReload(string status)
        {

            try
            {
				Microsoft.Win32.RegistryKey setting = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                setting.SetValue("DBNeedReload", status);
                setting = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes HasBackupNowItem the same way as setDBNeedReload; failures are silent.
        /// </summary>
        private void setHasBackupNowItem(string status)
        {
            try
            {
				Microsoft.Win32.RegistryKey setting = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                setting.SetValue("HasBackupNowItem", status);
                setting = null;
            }
            catch
            {
            }
        }
        #endregion -SetHasBackupNowItem/need reload event-

        /// <summary>
        /// Stores PCFolderID in the registry only. The PCFolderID member that the event handlers
        /// test is not assigned here.
        /// </summary>
        private void setPCFolderID(string value)
        {

            try
            {
				Microsoft.Win32.RegistryKey setting = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                setting.SetValue("PCFolderID", value);
                setting = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Returns "" if the read throws, including InvalidCastException for a non-string value. It
        /// returns null when the value is absent, because the cast keeps GetValue's null.
        /// </summary>
        private string getPCFolderID()
        {
            string result = "";
            try
            {
				Microsoft.Win32.RegistryKey setting = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));
                result = (string)setting.GetValue("PCFolderID");
                setting = null;
                return result;
            }
            catch
            {
                return result; 
            }
        }
    }
}
