/*
 * Pulls server-side folder changes down to local folders and keeps the per-path state used while
 * syncing and backing up. syncFromServer is the entry point: under a lock and a busy flag it
 * reloads the unsync rules from the registry, fetches every folder's change sequence through
 * getAllChangeSeq, and calls downloadFolder for the main sync folder and for each readable special
 * folder whose sequence differs from the one last recorded. It then saves the sequences and
 * updates status values. The change-sequence calls all post an XML request built from tokenString
 * and etagString, treat statuses 2 and 20 as session problems, and store the scrip the server
 * returns back into etagString, so they share that state. isInExcludeList decides which local
 * paths are skipped, and the presentation helpers keep a per-path mark through getMirrorValue and
 * setMirrorValue.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Windows.Forms;
using System.IO;
using Microsoft.Win32;
using System.Collections;
using System.Collections.Specialized;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Globalization;
using log4net;
using System.Net.NetworkInformation;
using System.Security.Principal;

namespace RalvoRio.Lorravel
{
    partial class BulkProcess
    {
        /// <summary>
        /// Counts a path as a temp file only when it is hidden and its extension is .tmp or .doc.
        /// If reading the attributes fails, for example because the path no longer exists, the path
        /// also counts as a temp file, so callers skip it.
        /// </summary>
        private Boolean isOfficeTempFile(string path) 
        {
            // Lowercasing makes the extension test case-insensitive; for example "A.TMP" becomes
            // "a.tmp" and its extension ".tmp" matches.
            path = path.ToLower();        

            try {
                FileAttributes attr = File.GetAttributes(path);
                if ((attr & FileAttributes.Hidden) == FileAttributes.Hidden) 
                {
                    string ext = Path.GetExtension(path);
                    if (ext == ".tmp")
                        return true;

                    if (ext == ".doc")
                        return true;

				}
				// A visible file is never a temp file here, and neither is a hidden file with any
				// other extension.
				return false;
			} catch {
                // The error case returns true, so a path whose attributes cannot be read is left
                // out rather than processed.
                return true;
            }
        }
        /// <summary>
        /// Returns true when the path should be left out of sync or backup. An existing file is
        /// checked for the System attribute, for the sync metadata name and, when CheckBackupRule
        /// gives "0", for the configured extension list. Anything else is checked only for the
        /// System attribute. Backup sources are also checked against the sync, special and excluded
        /// folders, and every path finally goes through isOfficeTempFile. Any exception excludes
        /// the path.
        /// </summary>
        private Boolean isInExcludeList(string path, Boolean isBackup)
        {                 
            try{
                // Every comparison below works on this lowercased copy, and each list entry is
                // lowercased as well, so matching ignores case.
                path = path.ToLower();
                //Is a file
                if (File.Exists(path)) 
                {
                    try 
                    {
                        // A System file is excluded before any name rule is consulted.
                        FileAttributes attr2 = File.GetAttributes(path);
                        if ((attr2 & FileAttributes.System) == FileAttributes.System) 
                            return true;
                    } 
                    catch 
                    {
                        // When the attributes of an existing file cannot be read, the file is kept
                        // (false). This differs from the outer catch, which excludes the path.
                        debugLog("ERROR", "isInExcludeList: Unexpected Error.");
                        return false;
                    }
                    //ignore sync file
                    if (path.EndsWith("info.eeesync"))
                        return true;
                    //ignore default file
                    if (CheckBackupRule(path) == "0")
                    {
                        // The extension list is read again on every call, and entries are matched
                        // as plain suffixes. An entry ".bak" excludes "a.bak", and an entry "bak"
                        // would also exclude "a.xbak".
                        string[] excludeList = readExcludeFileType();
                        for (int i = 0, len = excludeList.Length; i < len; i++)
                        {
                            // Blank entries are skipped because every string ends with "". Without
                            // this check, an empty entry would exclude every file.
                            if (excludeList[i] == "") { continue; }
                            if (path.EndsWith(excludeList[i].ToLower()))
                            {                        
                                return true;
                            }
                        }                
                    }
                }
                //Is a folder
                else 
                {                    
                    // Any path that is not an existing file reaches this branch and is tested only
                    // for the System attribute.
                    DirectoryInfo di = new DirectoryInfo(path);
                    if ((di.Attributes & FileAttributes.System) == FileAttributes.System)
                        return true;
                }

                // For backup sources, anything under the personal sync folder, a shared folder or
                // an excluded backup folder is skipped. The sync and shared folder match is a plain
                // prefix test, so "C:\Data" also matches "C:\Data2"; excluded folders match whole
                // path segments only.
                if (isBackup) 
                {
                    //if source folder is mySync Folder, ignore it                 
                    if (path.StartsWith(mainSyncFolderPath.ToLower()))
                    {
                        return true;
                    }
                    //特殊資料夾
                    for (int i = 0; i < specialFolderListCount; i++)
                    {
                        // Special folders use the same lowercase prefix test as the main sync
                        // folder, so any path beneath one of them is excluded from backup.
                        if (path.StartsWith(specialFolderLocalPathList[i].ToLower()))
                        {
                            return true;
                        }
                    }
                    //在排除備份清單裡面的資料夾
                    for (int i = 0; i < backupExcludeFolderListCount; i++)
                    {                        
                        // The trailing separator is trimmed so "C:\Old\" and "C:\Old" behave the
                        // same. With "c:\old", the paths "c:\old" and "c:\old\a.txt" are excluded
                        // and "c:\older" is not.
                        string excludePath = backupExcludeFolderLocalPathList[i].ToLower().TrimEnd(Path.DirectorySeparatorChar);
                        if (path == excludePath || path.StartsWith(excludePath + Path.DirectorySeparatorChar))
                        {
                            return true;
                        }
                    }
                }
                // The temp-file test applies to both sync and backup, and to folders as well. A
                // hidden folder whose name ends in ".tmp" is therefore also excluded.
                if (isOfficeTempFile(path)) return true;
                return false;
            }
            catch (Exception ex)
            {
                debugLog("isInExcludeList Error:", ex.Message);
                // Any unexpected failure, for example from reading the extension list, excludes
                // the path instead of letting it through.
                return true;
            }
        }
        /// <summary>
        /// If the ChangeSeq key already has a non-empty value under the folder name, returns
        /// without a request. Otherwise it posts a setchangeseq request for the folder ID. Every
        /// path returns "", so callers see the outcome only through side effects such as a cleared
        /// token.
        /// </summary>
        public String setChangeSeq(String currentFolderID, String currentFolderName) 
        {
            // Any registry failure is swallowed, so the request below is still made when the
            // stored value cannot be read.
            try
            {
                RegistryKey key = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\ChangeSeq"));
                String ChangeSeq = (String)key.GetValue(currentFolderName);
                if (ChangeSeq != null)
                {
                    // A stored non-empty value means the folder was already registered, and the
                    // network call is skipped.
                    if (ChangeSeq != "") return "";
                }                
            }
            catch 
            {
            }
                                
            // With no session token there is nothing to send, and the method returns at once.
            if (tokenString == "") return "";
            // An empty scrip is replaced by "system.new" before the request is built. The getters
            // later overwrite etagString with the scrip the server returns.
            if (etagString == "") etagString = "system.new";
            
            string mXML;                        
            string responseXML;
            XmlDocument oXML = new XmlDocument();
         
            mXML = @"<setchangeseq><token>" + tokenString + @"</token><scrip>" + etagString + @"</scrip><folderid>" + currentFolderID + @"</folderid></setchangeseq>";
            responseXML = postData(SURL1.infoRelayURL + @"/folder/setchangeseq/", mXML, true);
         
            // The status is found by a substring search on the raw reply, not by parsing. Status 2
            // runs CallApiStatus2OP and clears tokenString, so every request method in this class
            // returns early until a new token is set.
            if (responseXML.IndexOf("<status>2</status>") != -1)
            {
                CallApiStatus2OP();
                oXML = null;
                tokenString = "";
                return "";
            }
            else if (responseXML.IndexOf("<status>20</status>") != -1)
            {
                // Status 20 hands off to CallApiStatusNeedResetPwd and keeps the token, unlike
                // status 2.
                debugLog("ERROR", "setchangeseq: status 20");
                CallApiStatusNeedResetPwd();
                return "";
            }
            else if (responseXML.IndexOf("<status>0</status>") == -1)
            {
                oXML = null;
                return "";
            }

            return "";
        }        
        /// <summary>
        /// Posts a getallchangeseq request. On status 0 it parses the reply into a map from folder
        /// ID to change sequence, stores the reply's scrip in etagString and, unless the
        /// BackupSetting value TESTCLIENT is "1", copies syncinterval into SyncScanInterval.
        /// Returns null when there is no token, on any non-zero status, or when parsing fails;
        /// syncFromServer checks for that null before using the map.
        /// </summary>
        public StringDictionary getAllChangeSeq()
        {
            StringDictionary result = new StringDictionary();
            
            if (tokenString == "") return null;
            if (etagString == "") etagString = "system.new";

            string mXML;
            string responseXML;
            XmlDocument oXML = new XmlDocument();
            
            mXML = @"<getallchangeseq><token>" + tokenString + @"</token><scrip>" + etagString + @"</scrip></getallchangeseq>";
            responseXML = postData(SURL1.infoRelayURL + @"/folder/getallchangeseq/", mXML, true);
            if (ShowAllLog) debugLog("INFO", "getAllChangeSeq mXML:" + mXML);
            if (ShowAllLog) debugLog("INFO", "getAllChangeSeq responseXML:" + responseXML);

            // The status checks run before any parsing, so a failure reply never changes
            // etagString or the scan interval.
            if (responseXML.IndexOf("<status>2</status>") != -1)
            {
                CallApiStatus2OP();
                oXML = null;
                tokenString = "";
                return null;
            }
            else if (responseXML.IndexOf("<status>20</status>") != -1)
            {
                debugLog("ERROR", "getallchangeseq: status 20");
                CallApiStatusNeedResetPwd();
                return null;
            }
            else if (responseXML.IndexOf("<status>999</status>") != -1)
            {
                // Status 999 alone sets getAllChangeSeq999ERR before returning null. The other
                // failure statuses leave that flag untouched.
                OBPD.getAllChangeSeq999ERR = true;
                debugLog("Error", "getAllChangeSeq(): Unexcepted Network Error.");
                oXML = null;
                return null;
            }
            else if (responseXML.IndexOf("<status>0</status>") == -1)
            {
                oXML = null;
                return null;
            }

            try
            {
                oXML.LoadXml(responseXML);
                XmlNodeList oXmlNodeList;
                oXmlNodeList = oXML.SelectNodes("getallchangeseq");
                // The reply's scrip replaces etagString, so the next request sends the value from
                // this reply. A missing element throws here and ends in the catch, which returns
                // null.
                etagString = oXmlNodeList.Item(0).SelectNodes("scrip").Item(0).InnerText;

                XmlNodeList subList = oXmlNodeList.Item(0).SelectNodes("syncfolder");
                //正常scan同步時間
                String tempSyncScanInterval = oXmlNodeList.Item(0).SelectNodes("syncinterval").Item(0).InnerText;
                RegistryKey key6 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupSetting"));
                String TESTCLIENT = (String)key6.GetValue("TESTCLIENT");
                // When TESTCLIENT is "1", the locally stored scan interval is kept and the server
                // value is ignored.
                if (TESTCLIENT  != "1" ) setBackupSettingValue("SyncScanInterval", tempSyncScanInterval);
                key6.Close();
                key6 = null;

                for (int i = 0; i < subList.Count; i++)
                {
                    // StringDictionary.Add throws on a key it already holds. A reply that lists
                    // the same folder ID twice therefore ends in the catch, and the whole map is
                    // discarded as null.
                    result.Add(subList.Item(i).SelectNodes("folderid").Item(0).InnerText, subList.Item(i).SelectNodes("changeseq").Item(0).InnerText);
                }

                return result;
            }
            catch 
            {
                debugLog("ERROR", "getAllChangeSeq: Unexcepted Error.");
                return null; 
            }
        }
        /// <summary>
        /// Fetches one folder's change sequence. When the folder belongs to another user it sends
        /// isgroupaware 1 and the extra postData flag. On success it stores the sequence in ht
        /// under the folder ID, replacing any earlier entry, and returns it. It returns null for no
        /// token and for statuses 2, 999 and other non-zero statuses, but "" for status 20 and for
        /// parse failures, so callers must handle both values.
        /// </summary>
        public String getChangeSeq(String inFolderID, String inUserId, ref Hashtable ht)
        {
            String result = "";

            if (tokenString == "") return null;
            if (etagString == "") etagString = "system.new";

            string mXML;
            string responseXML;
            XmlDocument oXML = new XmlDocument();
            XmlNodeList oXmlNodeList;
            
            // An empty ID or the signed-in userID counts as the user's own folder; for example,
            // inUserId "" sends isgroupaware 0 and "15" sends 1 unless userID is "15".
            if (string.IsNullOrEmpty(inUserId) || (inUserId == userID))
            {
                mXML = @"<getchangeseq><token>" + tokenString + @"</token><scrip>" + etagString + @"</scrip><folderid>" + inFolderID + @"</folderid><isgroupaware>0</isgroupaware></getchangeseq>";
                responseXML = postData(SURL1.infoRelayURL + @"/folder/getchangeseq/", mXML, true);
            }
            else
            {
                mXML = @"<getchangeseq><token>" + tokenString + @"</token><scrip>" + etagString + @"</scrip><folderid>" + inFolderID + @"</folderid><isgroupaware>1</isgroupaware></getchangeseq>";
                responseXML = postData(SURL1.infoRelayURL + @"/folder/getchangeseq/", mXML, true, true);
            }
            
            if (responseXML.IndexOf("<status>2</status>") != -1)
            {
                CallApiStatus2OP();
                oXML = null;
                tokenString = "";
                return null;
            }
            else if (responseXML.IndexOf("<status>20</status>") != -1)
            {
                debugLog("ERROR", "getchangeseq: status 20");
                CallApiStatusNeedResetPwd();
                return "";
            }
            else if (responseXML.IndexOf("<status>999</status>") != -1)
            {
                debugLog("Error", "getChangeSeq(): Unexcepted Network Error.");
                oXML = null;
                return null;
            }
            else if (responseXML.IndexOf("<status>0</status>") == -1)
            {
                oXML = null;
                return null;
            }

            try
            {
                oXML.LoadXml(responseXML);
                oXmlNodeList = oXML.SelectNodes("getchangeseq");
                etagString = oXmlNodeList.Item(0).SelectNodes("scrip").Item(0).InnerText;
                result = oXmlNodeList.Item(0).SelectNodes("changeseq").Item(0).InnerText;

                // Removing before adding turns Hashtable.Add, which throws on an existing key,
                // into an insert-or-replace.
                if (ht.ContainsKey(inFolderID))
                {
                    ht.Remove(inFolderID);
                }
                ht.Add(inFolderID, result);                

                return result;
            }
            catch
            {
                debugLog("ERROR", "getChangeSeq: Unexcepted Error.");
                return "";
            }
        }
        /// <summary>
        /// Same request as the Hashtable overload, with two differences: status 20 returns null
        /// here, and status 245 removes the collaboration rule that matches localPath before
        /// returning null. The stored map is a StringDictionary, whose keys ignore case.
        /// </summary>
        public String getChangeSeq(String inFolderID, String inUserId, ref StringDictionary ht, String localPath)
        {
            String result = "";

            if (tokenString == "") return null;
            if (etagString == "") etagString = "system.new";

            string mXML;
            string responseXML;
            XmlDocument oXML = new XmlDocument();
            XmlNodeList oXmlNodeList;

            if (string.IsNullOrEmpty(inUserId) || (inUserId == userID))
            {
                mXML = @"<getchangeseq><token>" + tokenString + @"</token><scrip>" + etagString + @"</scrip><folderid>" + inFolderID + @"</folderid><isgroupaware>0</isgroupaware></getchangeseq>";
                responseXML = postData(SURL1.infoRelayURL + @"/folder/getchangeseq/", mXML, true);
            }
            else
            {
                mXML = @"<getchangeseq><token>" + tokenString + @"</token><scrip>" + etagString + @"</scrip><folderid>" + inFolderID + @"</folderid><isgroupaware>1</isgroupaware></getchangeseq>";
                responseXML = postData(SURL1.infoRelayURL + @"/folder/getchangeseq/", mXML, true, true);
            }

            if (responseXML.IndexOf("<status>2</status>") != -1)
            {
                CallApiStatus2OP();
                oXML = null;
                tokenString = "";
                return null;
            }
            else if (responseXML.IndexOf("<status>20</status>") != -1)
            {
                debugLog("ERROR", "getchangeseq: status 20");
                CallApiStatusNeedResetPwd();
                return null; 
            }
            else if (responseXML.IndexOf("<status>245</status>") != -1)
            {
                //delete wrong system record and fix local 
                ChangeNotExistCollaboration(localPath, strNotExist);
                // By this point the status 245 branch has already deleted the matching
                // collaboration rule for localPath. The caller only sees null.
                debugLog("Error", "getChangeSeq(): 245 Error.change local folder name");
                oXML = null;
                return null;
            }
            else if (responseXML.IndexOf("<status>999</status>") != -1)
            {
                debugLog("Error", "getChangeSeq(): Unexcepted Network Error.");
                oXML = null;
                return null;
            }
            else if (responseXML.IndexOf("<status>0</status>") == -1)
            {
                oXML = null;
                return null;
            }

            try
            {
                oXML.LoadXml(responseXML);
                oXmlNodeList = oXML.SelectNodes("getchangeseq");
                etagString = oXmlNodeList.Item(0).SelectNodes("scrip").Item(0).InnerText;
                result = oXmlNodeList.Item(0).SelectNodes("changeseq").Item(0).InnerText;

                // The same insert-or-replace as the other overload; syncFromServer passes its own
                // map here, so a fetched sequence is also stored in that map.
                if (ht.ContainsKey(inFolderID))
                {
                    ht.Remove(inFolderID);
                }
                ht.Add(inFolderID, result);

                return result;
            }
            catch
            {
                debugLog("ERROR", "getChangeSeq: Unexcepted Error.");
                return "";
            }
        }

        /// <summary>
        /// Writes one string value into the user's BackupSetting key and closes the key right away,
        /// so no handle stays open between calls.
        /// </summary>
        private void setBackupSettingValue(string name, string value)
        {
            RegistryKey rkEx = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupSetting"));
            rkEx.SetValue(name, value);
            rkEx.Close();
            rkEx = null;
        }
        
        /// <summary>
        /// Joins the text and status with one space and writes the line to the backup or the sync
        /// history logger. For example, ("a.txt", "OK", false) writes "a.txt OK" to the sync log.
        /// </summary>
        private void addHistory(string log, string status, bool isBackup)
        {
            if (isBackup)
            {
                log_net_Backup_A.Info(log + " " + status);
            }
            else
            {
                log_net_Sync_A.Info(log + " " + status);
            }
        }
        /// <summary>
        /// Returns the stored PRESENTATION mark. presetPresentation treats "" as no mark set, and
        /// changePresentation treats any value other than "1" as not done.
        /// </summary>
        private string getPresentation(string fileFullPath) 
        {
            string result = "";
            result = getMirrorValue("PRESENTATION", fileFullPath);

            return result;
        }
        private string getFolderID(string folderFullPath)
        {
            string result = "";
            result = getMirrorValue("FOLDER_ID", folderFullPath);

            return result;
        }
        /// <summary>
        /// Returns whatever setMirrorValue returns. changePresentation climbs to the parent folder
        /// only when this result is empty.
        /// </summary>
        private string setPresentation(string fileFullPath, string presentation, Boolean isBackup) 
        {
            return setMirrorValue("PRESENTATION", fileFullPath, presentation);
        }
        /// <summary>
        /// Marks the path "0" unconditionally. For a folder, it also marks each direct file that
        /// has no value yet, then recurses into every subfolder that is not excluded. Files that
        /// already have a mark keep it, and excluded subtrees are not visited. An exception stops
        /// the walk where it is and is only logged.
        /// </summary>
        public void presetPresentation(string path, Boolean isBackup) 
        {            
            try {
                debugLog("INFO", "presetPresentation :" + path);
                
                setMirrorValue("PRESENTATION", path, "0");

                if (Directory.Exists(path)) 
                {
                    string[] fileList = Directory.GetFiles(path, "*.*");
                    string[] folderList = Directory.GetDirectories(path, "*");

                    for (int i = 0; i < fileList.Length; i++) 
                    {
                        if (getMirrorValue("PRESENTATION", fileList[i]) == "")
                            setMirrorValue("PRESENTATION", fileList[i], "0");                        
                    }
                    // Exclusion is checked only for subfolders; files are marked whether or not
                    // they are excluded.
                    for (int i = 0; i < folderList.Length; i++) 
                    {
                        //Normal folder
                        if (!isInExcludeList(folderList[i], isBackup))
                            presetPresentation(folderList[i], isBackup);
                    }
                }            
            } catch (Exception e) {
                debugLog("ERROR", "program error, message = " + e.Message + ", stack trace = " + e.StackTrace);
            }
        }
        /// <summary>
        /// Writes a PRESENTATION mark and may carry it up to parent folders. With SkipChildCheck
        /// true the value is written directly. With false, only a folder asked for "1" is written:
        /// it gets "1" if every non-excluded child file and subfolder already has "1", otherwise
        /// "0", and the climb stops. Files and other values are not written in that mode, but the
        /// climb can still run. Returns the last write result or an error marker.
        /// </summary>
        private string changePresentation(string fileFullPath, string presentation, Boolean isBackup, Boolean SkipChildCheck)
        {
            if (ShowAllLog) debugLog("INFO", "changePresentation start:" + fileFullPath + "," + presentation);

            string result = "";
            try
            {
                // doDeep means the parent is inside a synced root, doChange means no child blocks
                // the mark, and doMe means the path is written without looking at its children.
                Boolean doDeep = false;
                Boolean doChange = true;
                Boolean doMe = true;
                if (!SkipChildCheck)
                {
                    doMe = false;

                    // A file, or any presentation other than "1", skips the child scan entirely,
                    // leaving doChange true and nothing written yet.
                    if ((presentation == "1") && (Directory.Exists(fileFullPath)))
                    {

                        if (ShowAllLog) debugLog("INFO", "changePresentation is Folder:" + fileFullPath);

                        string[] fileList = Directory.GetFiles(fileFullPath, "*.*");
                        string[] folderList = Directory.GetDirectories(fileFullPath, "*");

                        if (ShowAllLog) debugLog("INFO", "changePresentation Folder - fileList:" + fileFullPath);

                        for (int i = 0; i < fileList.Length; i++)
                        {
                            // Excluded children are ignored. The first non-excluded child without
                            // "1" ends the scan; for example, a folder holding a.txt="1" and
                            // b.txt="0" gets "0".
                            if ((!isInExcludeList(fileList[i], isBackup)) && (fileList[i].ToLower() != fileFullPath.ToLower()))
                            {
                                if (getPresentation(fileList[i]) != "1")
                                {
                                    doChange = false;
                                    break;
                                }
                            }
                        }

                        if (ShowAllLog) debugLog("INFO", "changePresentation Folder - folderList:" + fileFullPath);

                        for (int i = 0; i < folderList.Length; i++)
                        {
                            if ((!isInExcludeList(folderList[i], isBackup)) && (folderList[i].ToLower() != fileFullPath.ToLower()))
                            {
                                if (getPresentation(folderList[i]) != "1")
                                {
                                    doChange = false;
                                    break;
                                }
                            }
                        }

                        if (doChange)
                        {
                            if (ShowAllLog) debugLog("INFO", "changePresentation Folder - doChange true:" + fileFullPath);
                            result = setPresentation(fileFullPath, presentation, isBackup);
                            // Each write is followed by a shell refresh for the same path, so
                            // Explorer shows the new state.
                            refreshExplore(fileFullPath);
                            if (ShowAllLog) debugLog("INFO", "changePresentation Folder - doChange true end  " + result + " :" + fileFullPath);
                        }
                        else
                        {

                            if (ShowAllLog) debugLog("INFO", "changePresentation Folder - doChange false,presentation:" + presentation + ",  " + fileFullPath);
                            // A blocked folder is set to "0" even when "1" was requested. Because
                            // doChange is false, the parents are not revisited.
                            result = setPresentation(fileFullPath, "0", isBackup);
                            refreshExplore(fileFullPath);
                            if (ShowAllLog) debugLog("INFO", "changePresentation Folder - doChange false end:" + fileFullPath);
                        }
                    }
                }

                if (doMe)
                {

                    if (ShowAllLog) debugLog("INFO", "changePresentation File :" + fileFullPath);

                    result = setPresentation(fileFullPath, presentation, isBackup);
                    
                    if (ShowAllLog) debugLog("INFO", "changePresentation File 1 " + result + ":" + fileFullPath);

                    refreshExplore(fileFullPath);

                    if (ShowAllLog) debugLog("INFO", "changePresentation File end:" + fileFullPath);
                }


                try
                {
                    // The parent directory's path is prefix-tested against the main sync folder. A
                    // PathTooLongException returns a non-empty marker, so a recursive caller does
                    // not climb any further either.
                    if (Path.GetDirectoryName(fileFullPath).ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                        doDeep = true;
                }
                catch (System.IO.PathTooLongException e)
                {
                    debugLog("ERROR", "changePresentation GetDirectoryName PathTooLongException Error:" + e.Message);
                    result = "GetDirectoryName PathTooLongException";
                    return result;
                }

                //特殊資料夾
                if (ShowAllLog) debugLog("INFO", "changePresentation 1:" + fileFullPath);

                // The parent is also considered inside a synced root when it lies under any
                // special folder or any backup folder; the first match is enough.
                for (int i = 0; i < specialFolderListCount; i++)
                {
                    try
                    {
                        if (Path.GetDirectoryName(fileFullPath).ToLower().StartsWith(specialFolderLocalPathList[i].ToLower()))
                        {
                            doDeep = true;
                            break;
                        }
                    }
                    catch (System.IO.PathTooLongException e)
                    {
                        debugLog("ERROR", "changePresentation GetDirectoryName PathTooLongException Error:" + e.Message);
                        result = "GetDirectoryName PathTooLongException";
                        return result;
                    }
                }

                if (ShowAllLog) debugLog("INFO", "changePresentation 2:" + fileFullPath);

                //在備份清單裡面的資料夾
                for (int i = 0; i < backupFolderListCount; i++)
                {
                    try
                    {
                        if (Path.GetDirectoryName(fileFullPath).ToLower().StartsWith(backupFolderLocalPathList[i].ToLower()))
                        {
                            doDeep = true;
                            break;
                        }
                    }
                    catch (System.IO.PathTooLongException e)
                    {
                        debugLog("ERROR", "changePresentation GetDirectoryName PathTooLongException Error:" + e.Message);
                        result = "GetDirectoryName PathTooLongException";
                        return result;
                    }
                }

                if (ShowAllLog) debugLog("INFO", "changePresentation 3:doDeep-" + doDeep + ",doChange-" + doChange + ",   " + fileFullPath);

                //允許進行向上判斷
                if (doDeep && doChange)
                {
                    //目錄根已經換掉了(重複的path)就不用再來call了
                    try
                    {
                        // A non-empty write result from this call stops the climb. Only an empty
                        // result lets the parent be evaluated again.
                        if (result.Length > 0)
                        { }
                        else
                        {
                            // The parent is processed with the same value and mode. With
                            // SkipChildCheck true and main folder "C:\Sync", marking
                            // "C:\Sync\a\b.txt" writes b.txt, then "C:\Sync\a", then "C:\Sync",
                            // and stops because "C:\" lies outside every root.
                            result = changePresentation(Path.GetDirectoryName(fileFullPath), presentation, isBackup, SkipChildCheck);
                            if (ShowAllLog) debugLog("INFO", "changePresentation 3-1:" + result + ",   " + fileFullPath);
                        }
                    }
                    catch (System.IO.PathTooLongException e)
                    {
                        debugLog("ERROR", "changePresentation GetDirectoryName PathTooLongException Error:" + e.Message);
                        result = "GetDirectoryName PathTooLongException";
                        return result;
                    }
                    if (ShowAllLog) debugLog("INFO", "changePresentation 4:" + fileFullPath);
                }
            }
            catch (Exception e)
            {
                // Other exceptions are logged, and whatever result was reached so far is returned.
                debugLog("ERROR", "program error, message = " + e.Message + ", stack trace = " + e.StackTrace);
            }

            if (ShowAllLog) debugLog("INFO", "changePresentation 5:" + fileFullPath);
            return result;
        }

        /// <summary>
        /// Calls SHChangeNotify with SHCNE_UPDATEITEM and a wide-string path so the Windows shell
        /// reloads how the item is shown. Any exception is swallowed, and the method is static, so
        /// it can be called without an instance.
        /// </summary>
        public static void refreshExplore(string path)
        {
            try
            {
                SHChangeNotify(HChangeNotifyEventID.SHCNE_UPDATEITEM, HChangeNotifyFlags.SHCNF_PATHW, path, (IntPtr)0);
            }
            catch
            {
            }
        }
        /// <summary>
        /// Returns the server change sequence of the main sync folder, resolving its ID first if
        /// none is cached. Returns "-1" when the main folder is "DO_NOT_APPLY" or on any exception;
        /// a null map from getAllChangeSeq throws on indexing and ends there. If the ID is not in
        /// the map, the StringDictionary indexer returns null.
        /// </summary>
        public String getMySyncFolderChangeSeq()
        {
            try
            {
                StringDictionary result = getAllChangeSeq();
                if (mainSyncFolder != "DO_NOT_APPLY")
                {
                    if (mainSyncFolderID == "")
                    {
                        String tempMySyncFolderId = getMySyncFolderID();
                        // Only a numeric ID is cached. Otherwise mainSyncFolderID stays "" and the
                        // lookup below yields null.
                        if (IsNumeric(tempMySyncFolderId))
                        {
                            mainSyncFolderID = tempMySyncFolderId;
                        }
                    }
                    return result[mainSyncFolderID];
                }
                else
                {
                    return "-1";
                }

            }
            catch
            {
                return "-1";
            }
        }
        /// <summary>
        /// Builds the local name as RawEntryName, "_" and UserID, followed by whatever is left of
        /// the alias after every copy of the raw name is removed. For example, ("Docs (2)", "Docs",
        /// "7") gives "Docs_7 (2)", and ("Team", "Docs", "7") gives "Docs_7Team". An empty or
        /// matching alias gives "Docs_7".
        /// </summary>
        private String Collaboration_GetLoaclCollaborationFolderName(string inAlias, string RawEntryName, string UserID)
        {
            try
            {
                if (string.IsNullOrEmpty(inAlias))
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
                // Replace throws when RawEntryName is null or empty, so that case falls back to
                // the plain form; for example, ("x", "", "7") gives "_7".
                return RawEntryName + "_" + UserID;
            }
        }
        /// <summary>
        /// Deletes collaboration rules whose eleventh ';'-separated field equals the part of
        /// localPath left after the collaboration root is removed. It acts only when localPath
        /// starts with that root and with a special folder path, both compared without regard to
        /// case. The outer loop repeats the check once per special folder, and all errors are
        /// swallowed.
        /// </summary>
        private void ChangeNotExistCollaboration(String localPath, String strNotExist)
        {
            try
            {                
                for (int i = 0; i < specialFolderListCount; i++)
                {                    
                    if (localPath.ToLower(CultureInfo.CurrentCulture).IndexOf(mainLocalCollaborationPath().ToLower(CultureInfo.CurrentCulture)) == 0)
                    {
                        String datFolderName = "";
                        // The root text is removed wherever it occurs. With root "C:\Collab" and
                        // localPath "C:\Collab\Docs_7", the result is "\Docs_7".
                        datFolderName = localPath.Replace(mainLocalCollaborationPath(), "");

                        if (datFolderName.IndexOf("\\") >= 0)
                        {
                            // The text is cut from its first backslash, which is kept. For
                            // example, "Docs_7\sub" becomes "\sub", while "\Docs_7" is left
                            // unchanged.
                            datFolderName = datFolderName.Substring(datFolderName.IndexOf("\\"));
                        }
                        
                        if (localPath.ToLower(CultureInfo.CurrentCulture).IndexOf(specialFolderLocalPathList[i].ToLower(CultureInfo.CurrentCulture)) == 0)
                        {
                            RegistryKey key = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupSetting\SyncRule\CollaborationRule"));
                            string[] valueNameArr = key.GetValueNames();

                            if (valueNameArr.Length > 0)
                            {
                                for (int j = 0; j <= valueNameArr.Length - 1; j++)
                                {
                                    string oldvalue = (string)key.GetValue(valueNameArr[j]);

                                    if (oldvalue == "" || valueNameArr[j] == "")
                                    {
                                        continue;
                                    }

                                    string[] oldvalueArr = oldvalue.Split(';');

                                    // Rules with eleven fields or fewer are skipped because index
                                    // 10 holds the folder name compared below.
                                    if (oldvalueArr.Length <= 10)
                                    {
                                        continue;
                                    }

                                    if (oldvalueArr[10].ToLower(CultureInfo.CurrentCulture) == (datFolderName).ToLower(CultureInfo.CurrentCulture))
                                    {
                                        // Deleting while iterating is possible because
                                        // GetValueNames returned a separate array of names before
                                        // the loop started.
                                        key.DeleteValue(valueNameArr[j]);
                                        debugLog("INFO", "ChangeNotExistCollaboration:" + oldvalueArr[10]);
                                    }
                                }
                            }
                        }

                    }
                }
                    
                
            }
            catch
            {

            }
        }
        /// <summary>
        /// Downloads server changes for the main sync folder and for the special folders. When
        /// clearRegProblemFiles is true, deleteProblemFiles(2) runs first, even if sync turns out
        /// to be disabled. Sequences are compared with the last recorded values, and only changed
        /// or unknown folders are downloaded.
        /// </summary>
        public void syncFromServer(Boolean clearRegProblemFiles)
        {
            if (clearRegProblemFiles)
                deleteProblemFiles(2);

            debugLog("INFO", "syncFromServer start");

            // Disabled sync returns before the busy flag, the lock or any status value is touched.
            if (getDisableSync() == "1")
            {
                debugLog("INFO", "syncFromServer end(DisableSync)");
                return;
            }
            
            //during process, do not process
            if (syncFromServer_Locking) { debugLog("INFO", "syncFromServer locking,pass this one"); return; }      

            // The flag check above lets an overlapping call return at once instead of waiting. The
            // lock still serializes calls that pass the check at the same moment, and the flag is
            // cleared inside it.
            lock (locker1)
            {
            // flag is need to keep active sync-scan service know that we are downing files.
            syncFromServer_Locking = true;
            
            try
            {
                // TeamFolderID is loaded once from MyTeamFolderID under getCurrentUser()'s
                // BackupSetting key, not userID's. A missing value becomes "".
                if (String.IsNullOrEmpty(TeamFolderID))
                {
                    string localusername = getCurrentUser();
                    RegistryKey key10 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + localusername + @"\BackupSetting"));
                    TeamFolderID = (string)key10.GetValue("MyTeamFolderID", "");
                }

                if (SelectiveSyncRule == null)
                {
                    SelectiveSyncRule = new Hashtable();
                }

                //增加不備份的檔案規則
                try
                {
                    // SelectiveSyncRule is rebuilt on every run, so rules removed from the
                    // registry stop applying. Two names that differ only in case collide after
                    // lowercasing; Add then throws, err6 is logged, and the remaining names are
                    // not loaded.
                    SelectiveSyncRule.Clear();
                    
                    RegistryKey keyFileType = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupRule\UnSyncRule"));

                    string[] valueNameArr = keyFileType.GetValueNames();

                    if (valueNameArr == null)
                    { }
                    else
                    {
                        if (valueNameArr.Length == 0)
                        { }
                        else
                        {
                            for (int i = 0, len = valueNameArr.Length; i < len; i++)
                            {
                                string rulePath = "";

                                rulePath = valueNameArr[i].ToLower(CultureInfo.CurrentCulture);

                                SelectiveSyncRule.Add(rulePath, "");
                            }
                        }
                    }
                    keyFileType.Close();
                    keyFileType = null;
                }
                catch (Exception e)
                {
                    debugLog("ERROR", "syncFromServer err6:" + e.Message);
                }

                try
                {
                    //有其他檔案不sync上來的規則
                    if (SelectiveTeamRule == null)
                    {
                        // SelectiveTeamRule is filled only while it is null, so later registry
                        // changes are not reread by this method.
                        SelectiveTeamRule = new Hashtable();

                        RegistryKey keyFileType2 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupRule\UnSyncTeamRule"));

                        string[] valueNameArr2 = keyFileType2.GetValueNames();

                        if (valueNameArr2 == null)
                        { }
                        else
                        {
                            if (valueNameArr2.Length == 0)
                            { }
                            else
                            {
                                for (int i = 0, len = valueNameArr2.Length; i < len; i++)
                                {
                                    SelectiveTeamRule.Add(valueNameArr2[i].ToLower(CultureInfo.CurrentCulture), "");
                                }
                            }
                        }
                        keyFileType2.Close();
                        keyFileType2 = null;
                    }
                }
                catch (Exception e)
                {
                    debugLog("ERROR", "syncFromServer err10:" + e.Message);
                }

                // syncFromServerinProcess and SyncScanStatus "1" are reset only on the branch
                // where getAllChangeSeq returned a map. When the map is null, this method leaves
                // both set.
                syncFromServerinProcess = true;

                setStatus("SyncScanStatus", "1");

                // loadChangeSeq runs before the comparisons below, and saveChangeSeq runs after
                // the downloads, so one run's comparisons and stored results stay together.
                loadChangeSeq();

                StringDictionary ht = getAllChangeSeq();

                if (ht == null)
                {
                    debugLog("INFO", "syncFromServer ht == null!");
                }
                else
                {
                    //mySyncFolder
                    if (mainSyncFolder == "DO_NOT_APPLY")
                    {
                        debugLog("INFO", "syncFromServer mainSyncFolder == DO_NOT_APPLY!");
                    }
                    else
                    {
                        if (string.IsNullOrEmpty(mainSyncFolderID))
                        {
                            String tempMySyncFolderId = getMySyncFolderID();
                            if (IsNumeric(tempMySyncFolderId))
                            {
                                mainSyncFolderID = tempMySyncFolderId;
                                // setChangeSeq is called only when the main folder ID was just
                                // resolved, and it sends a request only if no value is stored
                                // under the folder name.
                                setChangeSeq(mainSyncFolderID, mainSyncFolder);
                            }
                        }

                        // A folder ID missing from the map yields null. Since IsNullOrEmpty is
                        // tested below, an unknown sequence always leads to a download.
                        String tempSeq = ht[mainSyncFolderID];
                        debugLog("INFO", "tempSeq :" + tempSeq);
                        debugLog("INFO", "currentChangeSeq :" + currentChangeSeq);
                        debugLog("INFO", "lastChangeSeq :" + lastChangeSeq);
                        // The "NETWORK_ERROR" value leaves currentChangeSeq and lastChangeSeq
                        // unchanged, so the next run compares against the same stored value.
                        if (tempSeq  == "NETWORK_ERROR")
                        {
                            debugLog("INFO", "tempSeq = NETWORK_ERROR! ");
                        }
                        else
                        {
                            currentChangeSeq = tempSeq;

                            // For example, with last "15" and server "16" the folder is
                            // downloaded. On "0", last becomes "16"; any other result clears it to
                            // "", which makes the next run download again.
                            if (((lastChangeSeq != currentChangeSeq)) || (String.IsNullOrEmpty(currentChangeSeq)))
                            {
                                debugLog("INFO", "change sequence modified, need sync! " + mainSyncFolderPath);

                                if (!Directory.Exists(mainSyncFolderPath)) Directory.CreateDirectory(mainSyncFolderPath);

                                // The main folder is downloaded with fixed arguments instead of
                                // the per-folder lists used for special folders. It is created
                                // first when it does not exist.
                                string status = downloadFolder(mainSyncFolderPath, mainSyncFolderID, "", "FF", 0, "");
                                if (status == "0")
                                {
                                    debugLog("INFO", "rtn is 0");
                                    lastChangeSeq = currentChangeSeq;
                                }
                                else
                                {
                                    debugLog("INFO", "rtn:" + status);
                                    lastChangeSeq = "";
                                }
                            }
                            else
                            {
                                if (ShowAllLog) debugLog("INFO", "lastChangeSeq != currentChangeSeq || currentChangeSeq == NULL , Else");
                            }
                        }
                    }

                    if (ShowAllLog) debugLog("INFO", "syncFromServer 19");
                    //specialFolders
                    try
                    {

                        for (int i = 0; i < specialFolderListCount; i++)
                        {
                            // Each folder has its own try with an empty catch, so an error in one
                            // folder is ignored and the loop moves on to the next.
                            try
                            {
                                debugLog("INFO", "Sync From Server:" + specialFolderDisplayList[i]);

                                // Null, empty and whitespace-only display names are skipped before
                                // any lookup or request.
                                if (String.IsNullOrEmpty(specialFolderDisplayList[i])) { continue; }
                                if ((specialFolderDisplayList[i].Trim() == "")) { continue; }

                                if (ht == null)
                                {
                                    debugLog("INFO", "ht == null!");
                                }
                                else
                                {
                                    // A sequence missing from the map is fetched on its own, and
                                    // only for readable folders. That call also stores the fetched
                                    // value in ht.
                                    String tempSeq = ht[specialFolderIDList[i]];
                                    PrivilegeRight pr = GetRightFromPrivilege(specialFolderPrivilegeList[i], specialFolderUserIDList[i]);
                                    if (pr.CanRead)
                                    {
                                        if (string.IsNullOrEmpty(tempSeq))
                                        {
                                            tempSeq = getChangeSeq(specialFolderIDList[i], specialFolderUserIDList[i], ref ht, specialFolderLocalPathList[i]);
                                        }
                                    }
                                    else
                                    {
                                        tempSeq = "";
                                        debugLog("ERROR", "Sync From Server CanRead:false");
                                        // A folder without read right is skipped and the loop
                                        // moves on to the next folder in the list.
                                        continue;
                                    }

                                    // A null from a failed getChangeSeq is not "NETWORK_ERROR", so
                                    // it still reaches the comparison and normally triggers a
                                    // download.
                                    if (tempSeq != "NETWORK_ERROR")
                                    {
                                        String sequence = "";
                                        sequence = tempSeq;
                                        if ((specialFolderLastChangeSeq[i] != sequence) || (sequence == ""))
                                        {
                                            debugLog("INFO", "change sequence modified, need sync! " + specialFolderDisplayList[i]);
                                            string result = "";
                                            // The team and collaboration branches create the
                                            // folder when missing and call downloadFolder with the
                                            // same arguments; only their log text differs.
                                            if ((specialFolderIDList[i] == TeamFolderID) && (!String.IsNullOrEmpty(TeamFolderID)))
                                            {
                                                debugLog("INFO", "syncFromServer Team downloadFolder:" + specialFolderLocalPathList[i]);
                                                if (!Directory.Exists(specialFolderLocalPathList[i]))
                                                {
                                                    debugLog("INFO", "syncFromServer Team create folder:" + specialFolderLocalPathList[i]);
                                                    Directory.CreateDirectory(specialFolderLocalPathList[i]);
                                                }

                                                result = downloadFolder(specialFolderLocalPathList[i], specialFolderIDList[i], specialFolderUserIDList[i], specialFolderPrivilegeList[i], specialFolderFileSizeLimitList[i], specialFolderExtList[i]);
                                            }
                                            else
                                            {
                                                debugLog("INFO", "syncFromServer Collaboration downloadFolder:" + specialFolderLocalPathList[i]);
                                                if (!Directory.Exists(specialFolderLocalPathList[i]))
                                                {
                                                    debugLog("INFO", "syncFromServer Collaboration create folder:" + specialFolderLocalPathList[i]);
                                                    Directory.CreateDirectory(specialFolderLocalPathList[i]);
                                                }

                                                result = downloadFolder(specialFolderLocalPathList[i], specialFolderIDList[i], specialFolderUserIDList[i], specialFolderPrivilegeList[i], specialFolderFileSizeLimitList[i], specialFolderExtList[i]);
                                            }
                                            // A failed download stores "0" as the last sequence.
                                            // For example, with sequence "42" and result "3", the
                                            // next run compares "42" with "0" and downloads again.
                                            if (result != "0") specialFolderLastChangeSeq[i] = "0";
                                            else specialFolderLastChangeSeq[i] = sequence;
                                        }
                                    }
                                }
                            }
                            catch
                            {
                            }

                        }
                    }
                    catch
                    {
                    }

                    if (ShowAllLog) debugLog("INFO", "syncFromServer 20");

                    //保存 change sequence
                    saveChangeSeq();
                    
                    // SyncScanStatus and the last-sync timestamps are updated only here, after
                    // both the main folder and the special folders have been processed.
                    ht = null;
                    
                    setStatus("SyncScanStatus", "0");
                    setLastProcessingTime("LastSyncFromServerTime");
                    setLastProcessingTime("LastSyncTime");
                    if (ShowAllLog) debugLog("INFO", "syncFromServer 21");

                    //有由於設定密碼造成的,才要啟動
                    if (dropSyncFromServer)
                    {
                        //啟動syncfromserver
                        resetMySyncFolderChangeSeq();
                    }

                    // dropSyncFromServer, checked just above to call resetMySyncFolderChangeSeq,
                    // is cleared here and again after the catch, so a pending request is acted on
                    // once.
                    syncFromServerinProcess = false;
                    dropSyncFromServer = false;
                    if (ShowAllLog) debugLog("INFO", "syncFromServer 22");
                }      
            }
            catch (Exception e)
            {
                // Any exception skips the remaining steps, including saveChangeSeq and the status
                // reset, and is only logged.
                debugLog("ERROR", "program error, message = " + e.Message + ", stack trace = " + e.StackTrace);
            }

            // This runs after success, after the null-map branch and after a caught exception
            // alike.
            dropSyncFromServer = false;

            // Because the catch above handles every Exception, the busy flag is cleared after any
            // failure inside the try, so the next call can proceed.
            syncFromServer_Locking = false;            
            }

            // The end entry is logged outside the lock, and it is written only when the method got
            // past the disabled and busy checks.
            debugLog("INFO", "syncFromServer end");

        }
    }
}
