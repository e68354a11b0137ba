/*
 * Turns local file-system events into cloud operations for the sync and backup folders, mapping
 * each local path to a server id through mirror values and keeping mirror state, history and rule
 * statistics in step. Folder deletes that arrive while a server sync runs are parked in
 * tempDeleteEventPath and tempDeletePathID under one shared key. checkIsMoveEvent then turns a
 * later event for a folder of the same name, inside deleteEventWaitMSec, into a server move
 * through moveProcess, which removes both entries. renameProcess and triggerProcess lock on
 * locker1 for sync and locker3 for backup, and triggerProcess picks other locks for special
 * folders before it uploads a folder or retries a file. The CRC32 helpers cut a file into
 * 16384-byte chunks and either store each chunk's checksum or report the chunks whose checksum
 * changed.
 */
using System;
using System.IO;
using System.Text;
using System.Globalization;
using System.Collections.Generic;
using System.Diagnostics;


using System.Windows.Forms;
using System.Threading;

using Obsaza.Utility;
using Microsoft.Win32;
using System.Runtime.InteropServices;

namespace RalvoRio.Lorravel
{
    partial class BulkProcess
    {
        /// <summary>
        /// Matches an incoming path to a parked folder delete by its last path segment only, not by
        /// its full path. Example: "C:\Sync\A\Docs" parked a moment ago and an event for
        /// "C:\Sync\B\Docs" share the segment "Docs", so the two become
        /// moveProcess("C:\Sync\A\Docs", "C:\Sync\B\Docs") and the method returns true.
        /// </summary>
        public bool checkIsMoveEvent(string path) {
            try {
                // With nothing parked there is no delete to pair with, so the path is not split at
                // all.
                if (tempDeleteEventPath.Count > 0) {
                    string[] temp;
                    string localPath = "";
                    // In the '\' form that moveProcess cuts, and parked deletes split on either separator (the watcher gives '/' under Mono).
                    path = path.Replace(Path.DirectorySeparatorChar, '\\');

                    // LastIndexOf finds the trailing backslash itself, so "C:\X\" becomes "C:\X".
                    // If a second trailing backslash is left over, the next line drops it before
                    // splitting.
                    if (path.EndsWith("\\")) path = path.Substring(0, (path.LastIndexOf("\\")));
                    if (path.EndsWith("\\")) temp = path.Substring(0, (path.Length - 1)).Split('\\');
                    else temp = path.Split('\\');

                    // The last segment is the folder's own name, and it is the only part compared
                    // with the parked keys.
                    localPath = temp[temp.Length - 1];

                    bool isFind = false;
                    // The first parked key that matches inside the time window wins. The loop
                    // exits as soon as moveProcess has run, because moveProcess removes that entry
                    // from the very collection being enumerated.
                    foreach (object parent in tempDeleteEventPath.Keys) {
                        string parentTemp = "";

                        parentTemp = (string)parent;

                        string parentPath = "";

                        // Parked keys are split on both '\' and the platform separator, so keys
                        // stored in either form yield the same last segment.
                        if (parentTemp.EndsWith("\\")) temp = parentTemp.Substring(0, (parentTemp.Length - 1)).Split('\\', Path.DirectorySeparatorChar);
                        else temp = parentTemp.Split('\\', Path.DirectorySeparatorChar);

                        parentPath = temp[temp.Length - 1];

                        if (parentPath == localPath) {
                            // The stored value is the DateTime.Now.Ticks recorded when
                            // deleteProcess parked the folder.
                            long ct = (long)tempDeleteEventPath[parent];
                            TimeSpan ts = new TimeSpan(DateTime.Now.Ticks - ct);
                            // A tick is 100 ns, so an entry parked 10,000,000 ticks ago is 1000 ms
                            // old and still matches if deleteEventWaitMSec is 1000 or more. Older
                            // entries stay parked and never pair with this event.
                            if (ts.TotalMilliseconds <= deleteEventWaitMSec) {
                                moveProcess(parentTemp, path);
                                isFind = true;
                                break;
                            }
                        }
                    }
                    return isFind;
                } else {
                    return false;
                }
            } catch {
                // Any exception, such as a failed cast of a key or value, is reported as "not a
                // move".
                return false;
            }
        }
        /// <summary>
        /// Moves a parked folder on the server into the folder that holds toPath, then drops both
        /// parked entries for path, whatever MoveFolderFile returns.
        /// </summary>
        public void moveProcess(string path, string toPath) {
            try {
                // A trailing backslash is removed first so that the cut below lands on the
                // separator before the last segment.
                if (toPath.EndsWith("\\")) toPath = toPath.Substring(0, toPath.Length - 1);
            } catch {
            }
            try {
                // Cuts toPath back to its parent. Example: "C:\Sync\B\Docs\" becomes
                // "C:\Sync\B\Docs" and then "C:\Sync\B". With no backslash at all, Substring(0,
                // -1) throws, and the catch leaves toPath unchanged.
                toPath = toPath.Substring(0, toPath.LastIndexOf("\\"));
            } catch {
            }
            string tempID = "";
            // This is the folder id that deleteProcess saved under the same key when it parked the
            // delete.
            tempID = (string)tempDeletePathID[path];

            // The special-folder user id comes from the source path, and the server move is made
            // on that user's behalf.
            string UserID = GetspecialFolderUerId(path);

            // The destination id is the mirror FOLDER_ID of the parent path worked out above.
            if (MoveFolderFile("FOLDER", tempID, getMirrorValue("FOLDER_ID", toPath), UserID)) {
            }
            // Both dictionaries share the key, so both are cleared together. The folder can then
            // no longer be paired by checkIsMoveEvent.
            tempDeletePathID.Remove(path);
            tempDeleteEventPath.Remove(path);
        }
        /// <summary>
        /// A path counts as a folder when it has a mirror FOLDER_ID and as a file otherwise. Before
        /// any server call, each branch checks isStopOpNow and dropDeleteProcess. A failed server
        /// delete increases OBPD.EventInOffLine, sets PRESENTATION to "0" on every parent and to
        /// "1" on the item, and records "Fail" in the history.
        /// </summary>
        public void deleteProcess(string path, bool isBackup) {
            debugLog("INFO", "deleteProcess start:" + path);

            // The special-folder user id is worked out once from the path and passed to every
            // server delete below.
            string tempSpecialFolderUserID = GetspecialFolderUerId(path);

            //File Flder
            if (getMirrorValue("FOLDER_ID", path) != "")//目錄
            {
                debugLog("INFO", "delete a folder");
                string tempID = getMirrorValue("FOLDER_ID", path);

                if (tempID == "")
                {
                    debugLog("INFO", "delete server folder pass,no Mirror FOLDER ID");
                }
                else
                {
                    // The folder branch goes on only when deleteMirror reports "1"; any other
                    // result ends the delete with no server call and no history entry.
                    if (deleteMirror(path) == "1")
                    {
                        if (isStopOpNow(isBackup))
                        {
                            debugLog("INFO", "deleteProcess dropped");
                        }
                        else
                        {
                            if (dropDeleteProcess)
                            {
                                debugLog("INFO", "dropDeleteProcess is true, deleteProcess dropped");
                            }
                            else
                            {
                                if (syncFromServerinProcess)
                                {
                                    // The key is stored without a trailing backslash. The same key
                                    // goes into both dictionaries, so moveProcess can later look
                                    // up the id and remove both entries.
                                    if (path.EndsWith("\\")) path = path.Substring(0, (path.LastIndexOf("\\")));
                                    // The tick count stored here is the start of the window that
                                    // checkIsMoveEvent measures against deleteEventWaitMSec.
                                    tempDeleteEventPath.Add(path, DateTime.Now.Ticks);
                                    tempDeletePathID.Add(path, tempID);
                                    debugLog("INFO", "syncFromServerinProcess is true, deleteProcess dropped");
                                } 
                                else
                                {
                                    debugLog("INFO", "modify presentation ok");
                                    // The server delete runs only when no sync from the server is
                                    // in progress. During such a sync the folder is parked above
                                    // instead, so it can still become a move.
                                    if (deleteFolderFile("FOLDER", tempID, isBackup, tempSpecialFolderUserID))
                                    {
                                        debugLog("INFO", "delete cloud folder ok");

                                        // On success the mirror values for the folder are cleared
                                        // through DeleteFitemChangeMirrorValue, with its first
                                        // argument false here and true in the file branch.
                                        DeleteFitemChangeMirrorValue(false, path, "deleteProcess");
                                        addHistory("delete:" + path, "OK", isBackup);
                                    }
                                    else
                                    {
                                        OBPD.EventInOffLine++;
                                        SetAllParentPRESENTATION(path, "0");
                                        setMirrorValue("PRESENTATION", path, "1");
                                        debugLog("INFO", "delete fail");
                                        addHistory("delete:" + path, "Fail", isBackup);
                                    }
                                }                                        
                            }
                        }
                    }
                }
            }
            else//檔案
            {
                debugLog("INFO", "delete a file");
                // FILE_STAT2 "1" is the marker that triggerProcess sets once it has counted the
                // file as processed. Here both the per-rule counters and the global ones (empty
                // path) go down by one file for total and processed. The sizes are not changed.
                if (getMirrorValue("FILE_STAT2", path) == "1")
                {
                    addRuleStatValue(path, "TotalFiles", -1);
                    addRuleStatValue("", "TotalFiles", -1);
                    addRuleStatValue(path, "ProcessedFiles", -1);
                    addRuleStatValue("", "ProcessedFiles", -1);
                }

                string tempID = getMirrorValue("FILE_ID", path);
                string presentation = getPresentation(path);
                if (tempID == "")
                {
                    debugLog("INFO", "delete server file pass,no Mirror FILE ID");
                }
                else
                {
                    if (isStopOpNow(isBackup))
                    {
                        debugLog("INFO", "deleteProcess dropped");
                    }
                    else
                    {
                        if (dropDeleteProcess)
                        {
                            debugLog("INFO", "dropDeleteProcess is true, deleteProcess dropped");
                        }
                        else
                        {
                            // A file is deleted on the server only when it has a mirror FILE_ID
                            // and neither stop condition holds; an empty id only logs.
                            if (deleteFolderFile("FILE", tempID, isBackup, tempSpecialFolderUserID))
                            {
                                debugLog("INFO", "delete cloud file ok");
                                DeleteFitemChangeMirrorValue(true, path, "deleteProcess");
                                debugLog("INFO", "modify presentation ok");
                                addHistory("delete:" + path, "OK", isBackup);
                            }
                            else
                            {
                                // The failure bookkeeping is the same as in the folder branch.
                                OBPD.EventInOffLine++;
                                SetAllParentPRESENTATION(path, "0");
                                setMirrorValue("PRESENTATION", path, "1");
                                debugLog("INFO", "delete fail");
                                addHistory("delete:" + path, "Fail", isBackup);
                            }
                        }
                    }
                }
            }
        }

        public bool isScanServerMove(string inPath) {
            // A local rename event on the path the server scan just moved, within 2 seconds, comes
            // from that scan and must not be sent back to the cloud.
            // Compared in the '\' form: under Mono the watcher gives '/' where the scan's path has '\'.
            if (inPath.Replace(Path.DirectorySeparatorChar, '\\') == nowServerMovePath.Replace(Path.DirectorySeparatorChar, '\\')) {
                TimeSpan stime = new TimeSpan(DateTime.Now.Ticks - nowServerMovePathTime.Ticks);
                // The path must match and the scan's move must be under two seconds old. Example:
                // an event 1.5 s after the scan's move returns true, and one at 2.0 s returns
                // false.
                if (stime.TotalSeconds < 2) {
                    debugLog("INFO", "Server scan rename :" + nowServerMovePath);
                    return true;
                }
            }

            return false;
        }

        public bool isScanServerDelete(string inPath) {
            // Unlike isScanServerMove there is no time limit. Any later event for the same path
            // matches for as long as nowLocalDeletePath holds it.
            if (inPath.Replace(Path.DirectorySeparatorChar, '\\') == nowLocalDeletePath.Replace(Path.DirectorySeparatorChar, '\\')) {
                debugLog("INFO", "Server scan delete :" + nowLocalDeletePath);
                return true;
            } else
                return false;

        }

        /// <summary>
        /// Renames the server item in place by its mirror id and then moves the mirror data from
        /// oldPath to newPath. The work runs under the same lock object that triggerProcess uses
        /// for that mode (locker1 for sync, locker3 for backup), so a rename does not overlap an
        /// upload taking that lock. A stop request drops the rename before any lookup.
        /// </summary>
        public void renameProcess(string newPath, string oldPath, bool isBackup) {
            debugLog("INFO", "renameProcess start:" + oldPath + "->" + newPath);

            if (isStopOpNow(isBackup))
            {
                debugLog("INFO", "renameProcess dropped");
            }
            else
            {
                string tempID;
                string tempReturnMessage;
                object currentlocker;

                if (!isBackup) currentlocker = locker1;
                else currentlocker = locker3;

                // Each return inside this block still releases the lock, because lock releases it
                // on any exit.
                lock (currentlocker)
                {
                    string tempSpecialFolderUserID = GetspecialFolderUerId(oldPath);
                    if (getMirrorValue("FOLDER_ID", oldPath) != "")//目錄
                    {
                        debugLog("INFO", "rename a folder");
                        tempID = getMirrorValue("FOLDER_ID", oldPath);

                        if (tempID == "")
                        {
                            return;
                        }

                        // Only the new file name goes to the server, and the item is found by its
                        // id. The server-side parent stays as it is.
                        tempReturnMessage = renameFolderFile("FOLDER", Path.GetFileName(newPath), tempID, isBackup, tempSpecialFolderUserID);
                        // A reply of "0" counts as success; "218" has its own branch below, and
                        // any other reply only logs and records "Fail".
                        if (tempReturnMessage == "0")
                        {
                            debugLog("INFO", "rename ok!");
                            // renameMirror moves the mirror data first. FOLDER_ID is then set on
                            // newPath and cleared on oldPath, and the old PRESENTATION is blanked.
                            renameMirror(oldPath, newPath);
                            setMirrorValue("FOLDER_ID", newPath, tempID);
                            setMirrorValue("FOLDER_ID", oldPath, "");
                            setMirrorValue("PRESENTATION", oldPath, "");
                            changePresentation(newPath, "1", isBackup, true);
                            try
                            {
                                string keyPath = "";
                                // The mirror key is the path with every ':' removed. When it is
                                // longer than MaxReplaceKeyLength, its first
                                // ReplaceKeyPreFixLength characters are lowercased with
                                // MirrorReplaceKeyDeCulture, hashed with CRC32 over their UTF-16
                                // bytes, and replaced by that number followed by "_".
                                keyPath = newPath.Replace(":", "");

                                if (keyPath.Length > MaxReplaceKeyLength)
                                    keyPath = Convert.ToString(CRC32.CalcCRC32Byte(System.Text.Encoding.Unicode.GetBytes(keyPath.Substring(0, ReplaceKeyPreFixLength).ToLower(MirrorReplaceKeyDeCulture))))
                                        + "_" + keyPath.Substring(ReplaceKeyPreFixLength);

                                string localIniFilePath = "";
                                // The ini file lives in the .awo folder under mirrorFolderPath for
                                // this key, and both branches build the same path.
                                if (triggerBackupStatus) localIniFilePath = mirrorFolderPath + "\\" + keyPath + "\\.awo\\" + userID + "_-10000_info.eeesync";
                                else localIniFilePath = mirrorFolderPath + "\\" + keyPath + "\\" + ".awo\\" + userID + "_-10000_info.eeesync";
                                   
                                IniFile iniFile = new IniFile(localIniFilePath);
                                // PATHKEY is rewritten with '\' separators and a trailing
                                // backslash, so the stored key follows the folder's new location.
                                iniFile.IniWriteValue("PATHKEY", "PATHKEY", newPath.Replace(Path.DirectorySeparatorChar, '\\') + "\\");
                                iniFile = null;
                            }
                            catch (Exception ex)
                            {
                                debugLog("INFO", "modify presentation Err:" + ex.Message);
                            }

                            // The shell is told to refresh triggerfullPath, passed as a
                            // wide-character path, rather than oldPath or newPath.
                            SHChangeNotify(HChangeNotifyEventID.SHCNE_UPDATEITEM, HChangeNotifyFlags.SHCNF_PATHW, triggerfullPath, (IntPtr)0);
                            
                            debugLog("INFO", "modify presentation ok!");
                            
                            addHistory("rename:" + oldPath + " -> " + newPath, "OK", isBackup);
                        }
                        else
                        {
                            if (tempReturnMessage == "218")
                            {
                                debugLog("INFO", "rename fail, parent folder id error");
                                // On "218" the parent of newPath gets "0" for both PRESENTATION
                                // and FOLDER_ID. The old mirror entry is deleted, and the method
                                // returns without moving any mirror data to newPath.
                                setMirrorValue("PRESENTATION", Path.GetDirectoryName(newPath), "0");
                                setMirrorValue("FOLDER_ID", Path.GetDirectoryName(newPath), "0");
                                debugLog("INFO", "modify presentation ok!");
                                addHistory("rename:" + oldPath + " -> " + newPath, "Fail", isBackup);
                                deleteMirror(oldPath);
                                return;//不做資料移動
                            }
                            debugLog("INFO", "rename fail");
                            addHistory("rename:" + oldPath + " -> " + newPath, "Fail", isBackup);
                        }
                    }
                    else//檔案
                    {
                        debugLog("INFO", "rename a file");
                        // Only a file with a mirror FILE_ID is renamed; an empty id returns
                        // quietly with no history entry.
                        tempID = getMirrorValue("FILE_ID", oldPath);
                        if (tempID == "")
                        {
                            return;
                        }
                        tempReturnMessage = renameFolderFile("FILE", Path.GetFileName(newPath), tempID, isBackup, tempSpecialFolderUserID);
                        if (tempReturnMessage == "0")
                        {
                            debugLog("INFO", "rename ok!");
                            setMirrorValue("FILE_ID", newPath, tempID);
                            setMirrorValue("FILE_ID", oldPath, "");
                            // FILE_MODIFIEDTIME moves to the new path just as FILE_ID does, and
                            // both are then cleared on the old path.
                            string tempMT = getMirrorValue("FILE_MODIFIEDTIME", oldPath);
                            setMirrorValue("FILE_MODIFIEDTIME", newPath, tempMT);
                            setMirrorValue("FILE_MODIFIEDTIME", oldPath, "");
                            setMirrorValue("PRESENTATION", oldPath, "");
                            changePresentation(newPath, "1", isBackup, true);
                            SHChangeNotify(HChangeNotifyEventID.SHCNE_UPDATEITEM, HChangeNotifyFlags.SHCNF_PATHW, triggerfullPath, (IntPtr)0);
                            debugLog("INFO", "modify presentation ok!");
                            addHistory("rename:" + oldPath + " -> " + newPath, "OK", isBackup);

                        }
                        else
                        {
                            if (tempReturnMessage == "218")
                            {
                                debugLog("INFO", "rename fail, parent folder id error");
                                setMirrorValue("PRESENTATION", Path.GetDirectoryName(newPath), "0");
                                setMirrorValue("FOLDER_ID", Path.GetDirectoryName(newPath), "0");
                                debugLog("INFO", "modify presentation ok!");
                                addHistory("rename:" + oldPath + " -> " + newPath, "Fail", isBackup);
                                deleteMirror(oldPath);
                                return;//不做資料移動
                            }
                            debugLog("INFO", "rename fail");
                            addHistory("rename:" + oldPath + " -> " + newPath, "Fail", isBackup);
                        }
                    }
                } //Lock
            }
        }

        /// <summary>
        /// The type is matched in upper case, so "Error" and "ERROR" both log at error level. Any
        /// other type is logged at info level with the type in front. A null type or a logger
        /// failure is swallowed, so logging never throws into the caller.
        /// </summary>
        private void debugLog(string type, string strLog)
        {
            try
            {
                switch (type.ToUpper())
                {
                    case "ERROR":
                        log_net_AWS.Error(strLog);
                        break;
                    case "INFO":
                        log_net_AWS.Info(strLog);
                        break;
                    default:
                        log_net_AWS.Info(type + " " + strLog);
                        break;
                }
            }
            catch
            { }
        }



        /// <summary>
        /// Reads DisableSync from the user's BackupSetting key. The result is "" when userID is
        /// empty or anything fails, and null when the key opens but has no such value, because
        /// GetValue returns null and the string cast keeps it.
        /// </summary>
        private string getDisableSync()
        {
            string ret = "";
            try
            {
                if (!string.IsNullOrEmpty(userID))
                {
                    RegistryKey reg = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));
                    ret = (string)reg.GetValue("DisableSync");
                    reg.Close();
                    reg = null;
                }
            }
            catch
            { }
            return ret;
        }

        /// <summary>
        /// Writes DisableSync under a key opened read-write. userID is not checked first, and any
        /// failure is dropped silently.
        /// </summary>
        private void setDisableSync(string value)
        {
            try
            {
                RegistryKey reg = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                reg.SetValue("DisableSync", value);
                reg.Close();
                reg = null;
            }
            catch
            { }
        }

        /// <summary>
        /// Sends the same message by three routes: NewPop under the product key, NewPop under its
        /// NewWebStorage subkey, and an Application event-log entry. Each route has its own try, so
        /// one failing does not stop the others.
        /// </summary>
        private void sendBubbleMessage(string message)
        {
            RegistryKey reg;
            try
            {
                reg = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                reg.SetValue("NewPop", message);
                reg.Close();
                reg = null;
            }
            catch { }
            try
            {
                reg = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\NewWebStorage"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                reg.SetValue("NewPop", message);
                reg.Close();
                reg = null;
            }
            catch
            {
            }

            try
            {
                EventLog ElgSystem = new EventLog();
                ElgSystem.Log = "Application";
                ElgSystem.Source = "BRIVERIA WebStorage";
                ElgSystem.WriteEntry(message);
                ElgSystem = null;
            }
            catch { }
        }

        /// <summary>
        /// Handles one create or change event for triggerfullPath. It chooses a lock by the kind of
        /// folder, drops the event if the matching automation setting is off, and then, under the
        /// lock, uploads the folder or retries the file upload. Afterwards it resets the event
        /// status and timestamps and may show a summary bubble. triggerBackupStatus,
        /// isBackupNowItem and triggerfullPath are fields read throughout, so they must be set
        /// before the call.
        /// </summary>
        public void triggerProcess()
        {
            debugLog("INFO", "triggerProcess start, triggerFullPath = " + triggerfullPath);
            try
            {
                #region 取得teamfolder id(存為static變數)
                // TeamFolderID is read from the registry only while it is empty. GetValue's
                // default of "" leaves it empty when the value is missing, so the next trigger
                // tries again.
                if (string.IsNullOrEmpty(TeamFolderID))
                {
                    string tempUserID = getCurrentUser();
                    RegistryKey CUSBSreg = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + tempUserID + "\\BackupSetting"));
                    TeamFolderID = (string)CUSBSreg.GetValue("MyTeamFolderID", "");
                }
                #endregion

                long tempSpecialFolderFileSizeLimitList = 0;
                string tempSpecialFolderExtList = "";

                if (triggerBackupStatus)
                {
                    debugLog("INFO", "backup trigger:" + triggerfullPath);
                    // Backup triggers skip the special-folder checks and use locker3 directly.
                    currentLocker = locker3;
                }
                else
                {
                    currentLocker = locker1;
                    #region bookmark;Collaboration;teamlocker;MyServerBackup;ProjectSpace判斷

                    // The special-folder lists are scanned in order, and the first entry whose
                    // local path prefixes the trigger path, compared without case, decides the
                    // lock.
                    for (int i = 0; i < specialFolderListCount; i++)
                    {
                        // An IE_FAVORITES entry only takes the bookmark lock if the path lies
                        // under it. If not, the loop moves to the next entry and does not try the
                        // other kinds for this one.
                        if (specialFolderDisplayList[i] == "IE_FAVORITES")
                        {
                            if (triggerfullPath.ToLower().StartsWith(specialFolderLocalPathList[i].ToLower()))
                            {
                                debugLog("INFO", "bookmark trigger:" + triggerfullPath);
                                currentLocker = lockerBookmark;
                                break;
                            }
                        }

                        //判斷是不是「這台電腦共用檔案」目錄
                        else if (specialFolderLocalPathList[i].ToLower(CultureInfo.CurrentCulture).StartsWith(mainLocalCollaborationPath().ToLower(CultureInfo.CurrentCulture)))
                        {
                            // Collaboration entries are the special folders whose local path lies
                            // under mainLocalCollaborationPath().
                            if (triggerfullPath.ToLower().StartsWith(specialFolderLocalPathList[i].ToLower()))
                            {
                                debugLog("INFO", "Collaboration trigger:" + triggerfullPath);
                                currentLocker = lockerCollaboration;
                                break;
                            }
                        }
                        else
                        {
                            //for Bsuiness V3
                            if (specialFolderLocalPathList[i].ToLower(CultureInfo.CurrentCulture).StartsWith(Business_BusinessFolderPath.ToLower(CultureInfo.CurrentCulture)))
                            {
                                // A ProjectSpace match also brings that folder's size limit and
                                // extension list, and the file upload below checks both.
                                if (triggerfullPath.ToLower().StartsWith(specialFolderLocalPathList[i].ToLower()))
                                {
                                    tempSpecialFolderFileSizeLimitList = specialFolderFileSizeLimitList[i];
                                    tempSpecialFolderExtList = specialFolderExtList[i];
                                    debugLog("INFO", "ProjectSpace trigger:" + triggerfullPath);
                                    currentLocker = lockerProjectSpace;
                                    break;
                                }
                            }
                            else
                            {
                                // A team folder is recognised by its server id equal to a
                                // non-empty TeamFolderID, not by its path alone.
                                if (specialFolderIDList[i] == TeamFolderID && !string.IsNullOrEmpty(TeamFolderID))
                                {
                                    if (triggerfullPath.ToLower().StartsWith(specialFolderLocalPathList[i].ToLower()))
                                    {
                                        debugLog("INFO", "Team trigger:" + triggerfullPath);
                                        currentLocker = lockerTeam;
                                        break;
                                    }
                                }
                            }
                        }
                    }
                    #endregion
                    // A backup-now item uses lockerBackupNow whatever the loop chose.
                    if (isBackupNowItem)
                    {
                        debugLog("INFO", "backupnow trigger:" + triggerfullPath);
                        currentLocker = lockerBackupNow;
                    }
                }
                // Only a trigger that matched no special folder stays on locker1 and is logged as
                // a plain sync-folder trigger.
                if (currentLocker == locker1)
                {
                    debugLog("INFO", "mySyncFolder trigger:" + triggerfullPath);
                }

                // When DisableSyncAutomation is "1", sync triggers are dropped only on locker1,
                // lockerCollaboration and lockerTeam. Bookmark, ProjectSpace and backup-now
                // triggers go on.
                if (triggerBackupStatus && getAutomation("DisableBackupAutomation") == "1")
                {
                    debugLog("INFO", "backup trigger and backupautomation is false, drop.");
                    return;
                }

                if (!triggerBackupStatus && getAutomation("DisableSyncAutomation") == "1" && currentLocker == locker1)
                {
                    debugLog("INFO", "mysyncfolder trigger and syncautomation is false, drop.");
                    return;
                }
                if (!triggerBackupStatus && getAutomation("DisableSyncAutomation") == "1" && currentLocker == lockerCollaboration)
                {
                    debugLog("INFO", "Collaboration folder trigger and syncautomation is false, drop.");
                    return;
                }
                if (!triggerBackupStatus && getAutomation("DisableSyncAutomation") == "1" && currentLocker == lockerTeam)
                {
                    debugLog("INFO", "Team folder trigger and syncautomation is false, drop.");
                    return;
                }
                string oldStatus = strEventType;
                // strEventType is cleared before the lock is taken.
                strEventType = "";
                // lock holds the object the field refers to at this moment. A later assignment to
                // currentLocker, such as the null written on exit, does not change which object is
                // released.
                lock (currentLocker)
                {
                    #region for Collaboration folder privilege
                    // Each privilege starts out granted, and only a collaboration folder owned by
                    // another user can turn any of them off.
                    bool privilege_D = true;
                    bool privilege_U = true;
                    bool privilege_R = true;
                    bool privilege_V = true;

                    bool privilege_d = true;
                    bool privilege_u = true;
                    bool privilege_r = true;
                    bool privilege_v = true;
                    if (currentLocker == lockerCollaboration)
                    {
                        try
                        {
                            // The default "FF" sets every bit, so all eight privileges stay
                            // granted when no entry matches.
                            string inPrivilege = "FF";
                            string tempUserID = userID;

                            for (int i = 0; i < specialFolderListCount; i++)
                            {
                                // This lookup compares paths with case, unlike the lock selection
                                // above. The privilege string and owner id come from the first
                                // entry that prefixes the path.
                                if (triggerfullPath.StartsWith(specialFolderLocalPathList[i]))
                                {
                                    inPrivilege = specialFolderPrivilegeList[i];
                                    tempUserID = specialFolderUserIDList[i];
                                    break;
                                }
                            }

                            // Only the first two characters are used, each a hex digit of four
                            // flags read from the high bit down.
                            if (inPrivilege.Length > 1)
                            {
                                try
                                {
                                    // The owner, compared without case, keeps every privilege.
                                    if (tempUserID.ToLower() == userID.ToLower())
                                    {
                                        //owner Privilege pass.
                                    }
                                    else
                                    {
                                        // Example: "A5". 'A' is 10, "1010", so U and D stay true
                                        // while R and V become false. '5' is "101", padded to
                                        // "0101", so u and d become false while r and v stay true.
                                        // A character that is not hex throws, and the catch logs
                                        // it; flags set before the throw keep their values.
                                        string bP1 = Convert.ToString(Convert.ToInt64(inPrivilege.Substring(0, 1).ToUpper(), 16), 2);
                                        while (bP1.Length < 4)
                                        {
                                            bP1 = "0" + bP1;
                                        }
                                        if (bP1.Substring(0, 1) == "0") privilege_U = false;
                                        if (bP1.Substring(1, 1) == "0") privilege_R = false;
                                        if (bP1.Substring(2, 1) == "0") privilege_D = false;
                                        if (bP1.Substring(3, 1) == "0") privilege_V = false;

                                        string bP2 = Convert.ToString(Convert.ToInt64(inPrivilege.Substring(1, 1).ToUpper(), 16), 2);
                                        while (bP2.Length < 4)
                                        {
                                            bP2 = "0" + bP2;
                                        }
                                        if (bP2.Substring(0, 1) == "0") privilege_u = false;
                                        if (bP2.Substring(1, 1) == "0") privilege_r = false;
                                        if (bP2.Substring(2, 1) == "0") privilege_d = false;
                                        if (bP2.Substring(3, 1) == "0") privilege_v = false;
                                    }
                                }
                                catch
                                {
                                    debugLog("INFO", "triggerProcess error in inPrivilege:" + inPrivilege + " Path:" + triggerfullPath);
                                }
                            }
                        }
                        catch
                        {
                        }
                    }
                    #endregion

                    // Both upload counters start at zero here, and the bubble messages at the end
                    // read them.
                    triggerMainSyncUploadFileCount = 0;
                    triggerBackupUploadFileCount = 0;

                    // An empty parent id means the parent folder is not known on the server.
                    triggerParentFolderID = getFolderID(Path.GetDirectoryName(triggerfullPath));
                    if (triggerParentFolderID == "")
                    {
                        debugLog("INFO", "triggerParentFolderID == null " + triggerfullPath);
                        debugLog("INFO", "force backup or sync scan");
                        // Instead of uploading, a full backup or sync scan runs. The event status
                        // and timestamps are not touched on this path.
                        if (triggerBackupStatus) scanBackupFolders();
                        else scanSyncFolders(false);
                    }
                    else
                    {
                        if (triggerBackupStatus)
                        {
                            setStatus("BackupEventStatus", "1");
                        }
                        else
                        {
                            setStatus("SyncEventStatus", "1");
                        }

                        // An excluded path uploads nothing, but it still goes through the status
                        // reset and timestamp updates below.
                        if (!isInExcludeList(triggerfullPath, triggerBackupStatus))
                        {
                            if (Directory.Exists(triggerfullPath))
                            {
                                bool isCheckModel = uploadFolder(triggerfullPath, triggerParentFolderID, triggerBackupStatus, false, true, true, tempSpecialFolderFileSizeLimitList, tempSpecialFolderExtList);

                                // When uploadFolder returns true, the backup root above the path
                                // is scanned with its own id.
                                if (isCheckModel)
                                {
                                    string rootBackupPath = GetRootBackupFolderPath(triggerfullPath);
                                    debugLog("INFO", "triggerProcess rootBackupPath:" + rootBackupPath + " ID:" + getFolderID(rootBackupPath));
                                    scanAFolder(rootBackupPath, getFolderID(rootBackupPath), true, false, "FF", userID, 0, "", false);//只做檢查用，不做上傳
                                }
                            }
                            else
                            {
                                // The result starts out as a success with Status -999. If the loop
                                // never runs, because MaxConnRetryCount is 0 or multi_retry is
                                // false, no failure is recorded.
                                BulkProcess.uploadFile_Return result = new BulkProcess.uploadFile_Return();
                                result.UpoadOK = true;
                                result.Status = -999;
                                int i;
                                // The Thread.Sleep(3000) sits in the loop's iterator, so it runs
                                // after each pass that ends without break, and once more after the
                                // last pass. Example: with MaxConnRetryCount 3 and the upload
                                // failing each time, there are three attempts about three seconds
                                // apart, then a final three-second wait before the loop exits.
                                for (i = 0; i < MaxConnRetryCount && multi_retry; Thread.Sleep(3000), i++)
                                {
                                    // lasterror is checked before the upload, so it holds the
                                    // error from an earlier upload. "224" ends the retries and
                                    // clears it, while "NOT_EXIST" ends them and leaves it set.
                                    if (lasterror == "224")
                                    {
                                        i = MaxConnRetryCount;
                                        lasterror = "";
                                        break;
                                    }

                                    if (lasterror == "NOT_EXIST")
                                    {
                                        i = MaxConnRetryCount;
                                        break;
                                    }

                                    // On "218" the parent's mirror entry is deleted and its
                                    // PRESENTATION set to "0". A backup-now item also checks
                                    // CheckPCFolder. On the first pass the result is still a
                                    // success, so no failure is recorded.
                                    if (lasterror == "218")
                                    {
                                        deleteMirror(FSIO_GetFItemParentFolderPath(triggerfullPath));
                                        setMirrorValue("PRESENTATION", FSIO_GetFItemParentFolderPath(triggerfullPath), "0");

                                        if (isBackupNowItem)
                                        {
                                            if (!CheckPCFolder())
                                            {
                                                PCFolderNotExist();
                                            }
                                        }
                                        break;
                                    }

                                    long fileSize = getFileSize(triggerfullPath);

                                    // FILE_STAT marks a file already counted in TotalFiles and
                                    // TotalSize, both for its rule and globally (empty path). This
                                    // stops retries and later triggers from counting it again.
                                    if (getMirrorValue("FILE_STAT", triggerfullPath) == "")
                                    {
                                        addRuleStatValue(triggerfullPath, "TotalFiles", 1);
                                        addRuleStatValue(triggerfullPath, "TotalSize", fileSize);
                                        addRuleStatValue("", "TotalFiles", 1);
                                        addRuleStatValue("", "TotalSize", fileSize);
                                        setMirrorValue("FILE_STAT", triggerfullPath, "1");
                                    }

                                    // A limit of 0 means no limit. An oversized file goes on the
                                    // problem list as "-221:" plus the limit, with kind 3 for
                                    // backup and 1 for sync. The loop then ends and the result is
                                    // still a success.
                                    if (tempSpecialFolderFileSizeLimitList > 0 && fileSize > tempSpecialFolderFileSizeLimitList)
                                    {
                                        debugLog("INFO", "triggerProcess upload File pass(1), fileSize>" + tempSpecialFolderFileSizeLimitList + "   Path:" + triggerfullPath);
                                        if (triggerBackupStatus) updateProblemFileList(triggerfullPath, "-221:" + tempSpecialFolderFileSizeLimitList, 3);
                                        else updateProblemFileList(triggerfullPath, "-221:" + tempSpecialFolderFileSizeLimitList, 1);
                                        break;
                                    }

                                    // A file whose extension is not allowed goes on the problem
                                    // list with "-100", with the same kind rule, and is not
                                    // uploaded.
                                    if (IsFileExtCanSync(triggerfullPath, tempSpecialFolderExtList) == false)
                                    {
                                        debugLog("INFO", "triggerProcess upload File pass(1), file Ext Limit(" + tempSpecialFolderExtList + "), Path:" + triggerfullPath);
                                        if (triggerBackupStatus) updateProblemFileList(triggerfullPath, "-100", 3);
                                        else updateProblemFileList(triggerfullPath, "-100", 1);
                                        break;
                                    }

                                    debugLog("INFO", "triggerProcess uploadFile start:" + triggerfullPath);
                                    result = uploadFile(triggerfullPath, triggerParentFolderID, triggerBackupStatus, false, true, true);
                                    debugLog("INFO", "triggerProcess uploadFile end:" + result.UpoadOK);

                                    // A stop request leaves the method at once, after clearing
                                    // currentLocker, with no status reset and no failure history.
                                    if (isStopOpNow(triggerBackupStatus))
                                    {
                                        debugLog("INFO", "triggerProcess stop:isStopOpNow");
                                        currentLocker = null;
                                        return;
                                    }

                                    if (result.UpoadOK)
                                    {
                                        if (File.Exists(triggerfullPath))//檔案存在時才記錄主機端存在，因可能有新檔影響而被刪除
                                        {
                                            setPresentation(triggerfullPath, "1", triggerBackupStatus);
                                        }

                                        // FILE_STAT2 marks the file as counted in ProcessedFiles
                                        // and ProcessedSize, and deleteProcess reads this marker
                                        // to take the file counts back.
                                        if (getMirrorValue("FILE_STAT2", triggerfullPath) == "")
                                        {
                                            addRuleStatValue(triggerfullPath, "ProcessedFiles", 1);
                                            addRuleStatValue(triggerfullPath, "ProcessedSize", fileSize);
                                            addRuleStatValue("", "ProcessedFiles", 1);
                                            addRuleStatValue("", "ProcessedSize", fileSize);
                                            setMirrorValue("FILE_STAT2", triggerfullPath, "1");
                                        }
                                        break;
                                    }

                                    // A file that vanished after a failed upload is not retried,
                                    // and the failure bookkeeping below records it.
                                    if (!File.Exists(triggerfullPath))
                                    {
                                        break;
                                    }

                                    // Opening for read checks that the file is reachable. If that
                                    // fails, the retries end, and if it succeeds the loop tries
                                    // the upload again after the wait.
                                    try
                                    {
                                        FileStream tempStream = null;
                                        tempStream = File.Open(triggerfullPath, FileMode.Open, FileAccess.Read);
                                        tempStream.Close();
                                    }
                                    catch (Exception ex)
                                    {
                                        if (i < MaxConnRetryCount) i = MaxConnRetryCount;
                                    }
                                }

                                // After a failed upload, lastChangeSeq is cleared for sync only.
                                // The file and all its parents get PRESENTATION "0", the offline
                                // counter rises, and the history records "Fail".
                                if (!result.UpoadOK)
                                {
                                    debugLog("INFO", "upload file error! retry=" + Convert.ToString(i));
                                    if (!triggerBackupStatus) lastChangeSeq = "";
                                    SetAllParentPRESENTATION(triggerfullPath, "0");
                                    setMirrorValue("PRESENTATION", triggerfullPath, "0");
                                    OBPD.EventInOffLine++;
                                    addHistory("upload:" + triggerfullPath, "Fail", triggerBackupStatus);
                                }
                            }
                        }

                        // Reached after an upload or an exclusion. It resets the status set to "1"
                        // above and stamps both the event time and the general time for the mode.
                        if (triggerBackupStatus)
                        {
                            setStatus("BackupEventStatus", "0");
                            setLastProcessingTime("LastBackupEventTime");
                            setLastProcessingTime("LastBackupTime");
                        }
                        else
                        {
                            setStatus("SyncEventStatus", "0");
                            setLastProcessingTime("LastSyncEventTime");
                            setLastProcessingTime("LastSyncTime");
                        }
                        // Example: with 3 files uploaded, "%value%" in MSG3 becomes "3". The
                        // bubble is skipped when HideMySyncFolderPopUP is "1".
                        if (triggerMainSyncUploadFileCount > 0)
                        {
                            if (getBackupSettingValue("HideMySyncFolderPopUP") != "1")
                            {
                                sendBubbleMessage(MSG3.Replace("%value%", Convert.ToString(triggerMainSyncUploadFileCount)));
                            }
                        }

                        if (triggerBackupUploadFileCount > 0)
                        {
                            // The backup bubble is opt-in (the setting must be "1"). If the
                            // language string is missing, the message is empty and is still sent.
                            if (getBackupSettingValue("ShowBackupPopUP_ItemFinish") == "1")
                            {
                                string tempMessage = "";
                                try
                                {
                                    tempMessage = languageString["backup_scan_complete"].ToString();
                                }
                                catch (Exception ex)
                                {
                                }

                                sendBubbleMessage(tempMessage);
                            }
                        }
                    }
                }//lock
            }
            catch (Exception err)
            {
                // An unexpected error only resets the status and timestamps for the mode; nothing
                // is added to the history.
                debugLog("Error", "triggerProcess() unexpected error." + err.Message + "\n" + err.Source);

                if (triggerBackupStatus)
                {
                    setStatus("BackupEventStatus", "0");
                    setLastProcessingTime("LastBackupEventTime");
                    setLastProcessingTime("LastBackupTime");
                }
                else
                {
                    setStatus("SyncEventStatus", "0");
                    setLastProcessingTime("LastSyncEventTime");
                    setLastProcessingTime("LastSyncTime");
                }
            }
            // Reached after normal completion or a caught error. The automation-drop returns above
            // skip it, so currentLocker then still holds the lock object chosen for that trigger.
            currentLocker = null;
        }

        /// <summary>
        /// Walks up from inPath one parent at a time until IsRoot accepts a path, and returns that
        /// path. Example: for "C:\Backup\A\B", the parents "C:\Backup\A" and then "C:\Backup" are
        /// tried in turn until IsRoot is true, with one recursive call per level.
        /// </summary>
        private string GetRootBackupFolderPath(string inPath)
        {
            string backRootPath = "";
            if (IsRoot(inPath))
            {
                backRootPath = inPath;
            }
            else
            {
                string tempParentPath = FSIO_GetFItemParentFolderPath(inPath);

                backRootPath = GetRootBackupFolderPath(tempParentPath);
            }
            return backRootPath;
        }
        /// <summary>
        /// Compares each 16384-byte chunk's CRC32 with the value stored for fileID and returns an
        /// entry "sequence|crc" for each chunk that differs, numbering chunks from 1. If an
        /// exception occurs, the entries found so far are returned.
        /// </summary>
        private List<string> findBackupCRC32Difference(string filePath, string fileID)
        {
            List<string> differenceTrunk = new List<string>();

            BinaryReader binaryReader = null;
            FileStream fs = null;

            try
            {
                debugLog("INFO", "findBackupCRC32Difference :" + filePath);

                int trunkTotal;
                long size;
                byte[] fileContent;
                string fileContentString;
                FileInfo fileInfo = new FileInfo(filePath);
                // The length is kept as a long, so files over 2 GB are handled.
                size = fileInfo.Length;
                fileInfo = null;

                // Chunk count example: 40000 bytes gives 2 full chunks plus 7232 bytes, so 3
                // chunks. Exactly 32768 bytes gives 2, and an empty file gets 1 chunk of zero
                // bytes.
                trunkTotal = (int)(size / 16384);
                if ((size % 16384) != 0) trunkTotal++;
                if (size == 0) trunkTotal = 1;

                debugLog("INFO", "trunk count:" + Convert.ToString(trunkTotal));

                fs = File.Open(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                binaryReader = new BinaryReader(fs);

                int fileSequence = 1;
                while (fileSequence <= trunkTotal)
                {
                    // Casting to long before the multiply keeps offsets past 2 GB correct. Each
                    // chunk is read from an explicit position rather than from wherever the last
                    // read stopped.
                    fs.Position = (long)(fileSequence - 1) * 16384;
                    // ReadBytes returns fewer bytes at the end of the file, and the checksum
                    // covers only the bytes actually read.
                    fileContent = binaryReader.ReadBytes(16384);
                    fileContentString = Convert.ToBase64String(fileContent);
                    string crc32 = Convert.ToString(CRC32.CalcCRC32Byte(fileContent));

                    if (getCRC32Value(fileID, Convert.ToString(fileSequence)) == crc32)
                    {
                        // A matching last chunk is still reported when a value is stored for the
                        // next number, because the file has become shorter. Example: a file cut
                        // from 40000 to 32768 bytes still matches chunk 2, but a value for chunk 3
                        // exists, so chunk 2 is reported and ClearCRC32Value is called with 2.
                        if (fileSequence == trunkTotal && getCRC32Value(fileID, Convert.ToString(fileSequence + 1)) != "")
                        {
                            debugLog("INFO", "Shorten trunk! trunk sequence:" + Convert.ToString(fileSequence));
                            differenceTrunk.Add(Convert.ToString(fileSequence) + "|" + crc32);
                            ClearCRC32Value(fileID, fileSequence);
                        }
                    }
                    else
                    {
                        debugLog("INFO", "trunk sequence:" + Convert.ToString(fileSequence) + " has difference!, old = " + getCRC32Value(fileID, Convert.ToString(fileSequence)) + ", new=" + crc32);
                        differenceTrunk.Add(Convert.ToString(fileSequence) + "|" + crc32);
                    }
                    fileSequence++;
                }
                binaryReader.Close();
                fs.Close();

                debugLog("INFO", "findBackupCRC32Difference ok!");
            }
            catch (Exception ex)
            {
                debugLog("ERROR", "program error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
            }
            // Cleanup runs after both success and failure. Each close has its own try, so a null
            // or already closed reader or stream is ignored.
            try
            {
                binaryReader.Close();
            }
            catch { }
            try
            {
                fs.Close();
                fs.Dispose();
                fs = null;
            }
            catch { }
            return differenceTrunk;
        }
        /// <summary>
        /// Writes the CRC32 of each 16384-byte chunk, numbered from 1, as keys of section
        /// TRUNKVALUE in trunkFolderPath\fileID.unique. Keys are only written here and never
        /// removed. Errors are logged and the streams are closed in the cleanup that follows.
        /// </summary>
        private void generateBackupCRC32Value(string filePath, string fileID)
        {
            FileStream fs = null;
            BinaryReader binaryReader = null;

            try
            {
                debugLog("INFO", "generateBackupCRC32Value :" + filePath);

                int trunkTotal;
                long size;
                byte[] fileContent;
                string fileContentString;

                FileInfo fileInfo = new FileInfo(filePath);
                size = fileInfo.Length;
                fileInfo = null;

                trunkTotal = (int)(size / 16384);
                // The cap counts full chunks only, before any partial chunk is added. Example: 700
                // full chunks plus 100 bytes becomes 600 plus 1, so 601 chunks covering the first
                // 601 × 16384 bytes. A file of exactly 700 full chunks gets 600.
                if (trunkTotal > 600) trunkTotal = 600;
                if ((size % 16384) != 0) trunkTotal++;
                if (size == 0) trunkTotal = 1;

                debugLog("INFO", "trunk count:" + Convert.ToString(trunkTotal));

                fs = File.Open(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                binaryReader = new BinaryReader(fs);

                string iniPath = trunkFolderPath + "\\" + fileID + ".unique";
                IniFile iniFile = new IniFile(iniPath);

                int fileSequence = 1;
                while (fileSequence <= trunkTotal)
                {
                    // Here the position is multiplied as int. Because of the cap, the largest
                    // value is 600 × 16384 = 9,830,400, well inside int range.
                    fs.Position = (fileSequence - 1) * 16384;
                    fileContent = binaryReader.ReadBytes(16384);
                    fileContentString = Convert.ToBase64String(fileContent);

                    string crc32 = "";
                    crc32 = Convert.ToString(CRC32.CalcCRC32Byte(fileContent));

                    // Each chunk's checksum goes under its sequence number, the key that the
                    // comparison side looks up by the same number.
                    iniFile.IniWriteValue("TRUNKVALUE", Convert.ToString(fileSequence), crc32);

                    fileSequence++;
                }

                iniFile = null;
                binaryReader.Close();
                fs.Close();

                debugLog("INFO", "generateBackupCRC32Value ok!");
            }
            catch (Exception ex)
            {
                debugLog("ERROR", "program error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
            }
            try
            {
                binaryReader.Close();
            }
            catch { }
            try
            {
                fs.Close();
                fs.Dispose();
                fs = null;
            }
            catch { }
        }
    }
}
