/*
 * Sends this process's requests to the server and keeps the local records that go with sync and
 * backup. postData hands each request to a fresh webUpload built by TwinWebUpload from this
 * process's account fields, encrypts the body and decrypts the reply when encryptedAPI is "1", and
 * turns any exception into a status-999 reply. Mirror records are hidden INI files, one per parent
 * folder under mirrorFolderPath, each stamped with a PATHKEY naming the folder it belongs to;
 * setMirrorValue creates and fills them, getMirrorValue checks the PATHKEY before returning a
 * value, and renameMirror moves them with their folder. Chunk CRCs, problem lists, change
 * sequences, backup rules and statistics live in further INI files and under the user's registry
 * key.
 */
using System;
using System.Globalization;
using System.IO;
using System.Xml;
using Microsoft.Win32;
using Obsaza.Utility;

namespace RalvoRio.Lorravel
{
    /// <summary>
    /// Requests, mirror records, change sequences, problem lists and the backup scan of a
    /// BulkProcess. Requests go out through webUpload's transport, the mirror records are the same
    /// INI files Form1 writes.
    /// </summary>
    internal partial class BulkProcess
    {
        /// <summary>The service id the requests go out under; sync and backup share the signed-in one.</summary>
        private string GetSID(bool isBackup)
        {
            // isBackup is not consulted, so sync and backup requests both go out with sequenceID.
            return sequenceID;
        }

        private bool IsNumeric(string value)
        {
            // Uses Visual Basic's IsNumeric, so any string that converts to a number counts, not
            // only plain digits.
            return Microsoft.VisualBasic.Information.IsNumeric(value);
        }

        private string FSIO_GetFItemParentFolderPath(string inPath)
        {
            // Delegates to Form1's helper so parent paths, and the mirror keys built from them,
            // match what Form1 computes.
            return Form1.FSIO_GetFItemParentFolderPath(inPath);
        }

        #region requests
        /// <summary>A webUpload carrying this process's account, used for its request and sign-out code.</summary>
        private webUpload TwinWebUpload(bool isBackup)
        {
            // A new instance on every call copies the field values as they are now, so a later
            // change to tokenString here is not seen by an instance already built.
            webUpload wu = new webUpload();
            wu.strWorkID = strWorkID;
            wu.ShowAllLog = ShowAllLog;
            wu.PrivateOpenIDLogin = PrivateOpenIDLogin;
            wu.strProductFullName = strProductFullName;
            wu.strPanelAPFileName = strPanelAPFileName;
            wu.strProductName = strProductName;
            wu.userID = userID;
            wu.tokenString = tokenString;
            wu.sid = GetSID(isBackup);
            wu.stringProgKey = stringProgKey;
            wu.isBackup = isBackup;
            wu.versionString = versionString;
            wu.stringManufacturer = stringManufacturer;
            wu.stringProductName = stringProductName;
            wu.SURL1 = SURL1;
            wu.inlastCommand = inlastCommand;
            return wu;
        }

        private void CallApiStatus2OP()
        {
            // Status handling always goes through the sync (isBackup false) transport.
            TwinWebUpload(false).CallApiStatus2OP();
        }

        private void CallApiStatusNeedResetPwd()
        {
            TwinWebUpload(false).CallApiStatusNeedResetPwd();
        }

        private string postData(string rUrl, string dataStr, bool isBackup)
        {
            // isgroupaware false: no Authorization header for another user's folder is added.
            return postData(rUrl, dataStr, isBackup, false);
        }

        /// <summary>
        /// Sends dataStr to rUrl and returns the reply. With encryptedAPI "1" the body goes out
        /// encrypted with the built-in key and the reply is decrypted. isgroupaware adds the signed
        /// Authorization header for another user's folder. Any failure gives "&lt;status&gt;999&lt;/status&gt;".
        /// </summary>
        private string postData(string rUrl, string dataStr, bool isBackup, bool isgroupaware)
        {
            const string failed = "<status>999</status>";
            try
            {
                // Encryption happens before the transport sees the body, so the transport only
                // ever sends the encrypted text.
                if (encryptedAPI == "1") dataStr = enc.StringEncrypt(dataStr);
                string reply = TwinWebUpload(isBackup).postData(rUrl, dataStr, isgroupaware);
                // The failure sentinel is plain text, so it is passed through rather than
                // decrypted.
                if (encryptedAPI == "1" && reply != failed) reply = enc.StringDecrypt(reply);
                return reply;
            }
            catch (Exception ex)
            {
                // Failures in encryption, the transport or decryption all end here; only the
                // message is logged and the caller sees status 999.
                debugLog("ERROR", "postData error, url = " + rUrl + ", message = " + ex.Message);
                return failed;
            }
        }

        /// <summary>
        /// The id of the folder named folderName under parentFolderID, "" when there is none, or
        /// "NETWORK_ERROR".
        /// </summary>
        private string getCurrentFolderID(string folderName, string parentFolderID, bool isBackup, string inUserId)
        {
            // With no token no request is made, and the caller gets "", the same as for a folder
            // that is not found.
            if (tokenString == "") return "";
            // The first request goes out with "system.new"; every reply that parses stores its
            // scrip at the line reading the scrip node, so later requests carry the server's
            // latest value.
            if (etagString == "") etagString = "system.new";
            // Example: inUserId "" or equal to userID means one's own folder, no isshared element
            // and no group-aware header; any other id asks about that user's folder.
            bool isShared = !string.IsNullOrEmpty(inUserId) && inUserId != userID;
            // Only the folder name is Base64-encoded; token, scrip, ids and parent go into the XML
            // as they are.
            string request = "<propfind><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>"
                + (isShared ? inUserId : userID) + "</userid><parent>" + parentFolderID + "</parent><find>"
                + SimpleBase64.Encode(folderName) + "</find><type>system.folder</type>" + (isShared ? "<isshared>1</isshared>" : "") + "</propfind>";
            string result = postData(SURL1.infoRelayURL + "/find/propfind/", request, isBackup, isShared);

            // Each test includes the closing tag, so "<status>2</status>" does not also match
            // status 20. Status 2 clears tokenString, so every later call returns "" at the token
            // check until a token is set again.
            if (result.IndexOf("<status>2</status>") != -1)
            {
                CallApiStatus2OP();
                tokenString = "";
                return "";
            }
            if (result.IndexOf("<status>20</status>") != -1)
            {
                // Unlike status 2, the token is kept here.
                CallApiStatusNeedResetPwd();
                return "";
            }
            // The postData sentinel becomes "NETWORK_ERROR", letting callers tell a network
            // failure apart from "no such folder".
            if (result.IndexOf("<status>999</status>") != -1) return "NETWORK_ERROR";
            // Any status other than 0, 2, 20 or 999 is treated as not found.
            if (result.IndexOf("<status>0</status>") == -1) return "";
            try
            {
                XmlDocument reply = new XmlDocument();
                // No resolver, so the reply's DTDs or external entities are not fetched.
                reply.XmlResolver = null;
                reply.LoadXml(result);
                XmlNode propfind = reply.SelectSingleNode("propfind");
                // The scrip is taken before the type check, so a not-found reply still advances
                // etagString.
                etagString = propfind.SelectSingleNode("scrip").InnerText;
                if (propfind.SelectSingleNode("type").InnerText == "system.notfound") return "";
                return propfind.SelectSingleNode("id").InnerText;
            }
            catch
            {
                debugLog("ERROR", "getCurrentFolderID: Invalid XML.");
                return "";
            }
        }
        #endregion

        #region mirror records
        // One INI file per parent folder, <mirrorFolderPath>\<parent path without ':'>\.awo\<user>_-10000_info.eeesync,
        // written the way Form1.setMirrorValue / getMirrorValue write and read it.

        private string MirrorKey(string path)
        {
            // Example: a parent path of "C:\Docs" gives the key "C\Docs", which becomes a
            // subfolder path under mirrorFolderPath.
            string key = FSIO_GetFItemParentFolderPath(path).Replace(":", "");
            // Over-long keys keep their length down by replacing the first ReplaceKeyPreFixLength
            // characters, lower-cased with MirrorReplaceKeyDeCulture and encoded as UTF-16, with
            // their CRC32 in decimal, followed by "_" and the untouched remainder.
            if (key.Length > MaxReplaceKeyLength)
                key = Convert.ToString(CRC32.CalcCRC32Byte(System.Text.Encoding.Unicode.GetBytes(key.Substring(0, ReplaceKeyPreFixLength).ToLower(MirrorReplaceKeyDeCulture)))) + "_" + key.Substring(ReplaceKeyPreFixLength);
            return key;
        }

        private static string MirrorItemName(string path)
        {
            // '=', '[' and ']' would be read as INI syntax, so they are escaped with '*' and '?',
            // '<' or '>', characters Windows file names cannot hold, so escapes cannot collide
            // with real names.
            return Form1.FSIO_GetFItemName(path).Replace("=", "*?").Replace("[", "*<").Replace("]", "*>");
        }

        /// <summary>Writes (or, with "" or null, removes) one value of an item; "" on success, else the error.</summary>
        private string setMirrorValue(string section, string key, string value)
        {
            try
            {
                // A blank key is reported as success with nothing written; a null key throws here
                // and comes back as a NullReferenceException message.
                if (string.IsNullOrEmpty(key.Trim())) return "";
                // The key is computed before the PC folder check, so a path the helpers reject
                // fails even when no write would follow.
                string fullPathHash = MirrorKey(key);
                // Without a PC folder nothing is written, yet the result is still "" (success).
                if (PCFolderID == "" || PCFolderID == "NOT_EXIST") return "";

                string folder = mirrorFolderPath + "\\" + fullPathHash;
                string infoPath = folder + "\\.awo\\" + userID + "_-10000_info.eeesync";
                if (!File.Exists(infoPath))
                {
                    foreach (string dir in new string[] { folder, folder + "\\.awo" })
                        if (!Directory.Exists(dir))
                        {
                            Directory.CreateDirectory(dir);
                            new DirectoryInfo(dir).Attributes = FileAttributes.Hidden | FileAttributes.System;
                        }
                    // The new file starts with the UTF-16 little-endian byte order mark and
                    // nothing else, so it begins as an empty Unicode text file.
                    File.WriteAllBytes(infoPath, new byte[] { 255, 254 });
                    File.SetAttributes(infoPath, FileAttributes.Hidden | FileAttributes.System);
                }

                IniFile IF = new IniFile(infoPath);
                // PATHKEY is written only while empty, so a file keeps its first owner until
                // getMirrorValue clears the stamp.
                if (IF.IniReadValue("PATHKEY", "PATHKEY") == "")
                {
                    string pathKeyText = FSIO_GetFItemParentFolderPath(key).Replace("=", "*?").Replace("[", "*<").Replace("]", "*>");
                    // A trailing backslash is always present, because a drive root such as "C:\"
                    // already ends in one; getMirrorValue treats a PATHKEY without it as damaged.
                    IF.IniWriteValue("PATHKEY", "PATHKEY", pathKeyText.EndsWith(":\\") ? pathKeyText : pathKeyText + "\\");
                }
                // Backslashes are also stripped from the escaped item name before it becomes the
                // INI key.
                IF.IniWriteValue(section, MirrorItemName(key).Replace("\\", ""), string.IsNullOrEmpty(value) ? null : value);
                return "";
            }
            catch (Exception exp)
            {
                debugLog("ERROR", "setMirrorValue error, message = " + exp.Message + ", stack trace = " + exp.StackTrace);
                // The caller gets text such as "IOException: <message>", so any non-empty result
                // means failure.
                return exp.GetType().Name + ": " + exp.Message;
            }
        }

        /// <summary>One value of an item, or "" when there is none or its file belongs to another folder.</summary>
        private string getMirrorValue(string section, string key)
        {
            try
            {
                // A system ".awo" beside the item is stale and goes, as in Form1.getMirrorValue.
                string besideItem = Path.GetDirectoryName(key) + "\\.awo";
                // Only a .awo carrying the System attribute is removed, and a failed delete is
                // ignored.
                if (Directory.Exists(besideItem) && (new DirectoryInfo(besideItem).Attributes & FileAttributes.System) == FileAttributes.System)
                    try { Directory.Delete(besideItem, true); } catch { }

                string PKey = MirrorKey(key);
                // Same PC folder check as setMirrorValue, but here it yields "no value".
                if (PCFolderID == "" || PCFolderID == "NOT_EXIST") return "";
                string infoPath = mirrorFolderPath + "\\" + PKey + "\\.awo\\" + userID + "_-10000_info.eeesync";
                if (!File.Exists(infoPath)) return "";

                IniFile stat = new IniFile(infoPath);
                // Escapes are undone so PATHKEY can be compared with a real path.
                string cpath = stat.IniReadValue("PATHKEY", "PATHKEY").Replace("*?", "=").Replace("*<", "[").Replace("*>", "]");
                if (!cpath.EndsWith("\\"))
                {
                    // A damaged PATHKEY: mend it and forget every id and time of this file.
                    debugLog("INFO", "clear All Pathkay=" + cpath);
                    stat.IniWriteValue("PATHKEY", "PATHKEY", cpath + "\\");
                    // Values are set to "" rather than removed, so the keys stay listed.
                    foreach (string clearSection in new string[] { "FILE_MODIFIEDTIME", "PRESENTATION", "FILE_ID", "FOLDER_ID" })
                        foreach (string k in stat.IniGetKeys(clearSection))
                            stat.IniWriteValue(clearSection, k, "");
                }

                string replacedKey = MirrorItemName(key);
                // The value is read first but returned only if the ownership check below passes.
                string value = stat.IniReadValue(section, replacedKey);
                // Case-insensitive prefix test: with PATHKEY "C:\Docs\" and a parent of "C:\Docs",
                // "C:\Docs\a.txt" matches and the value is returned. On a mismatch PATHKEY is
                // emptied, so the next setMirrorValue stamps the file with its own folder.
                if (!(FSIO_GetFItemParentFolderPath(key) + "\\" + replacedKey).ToLower().StartsWith(cpath.ToLower()))
                {
                    debugLog("INFO", "Clear Pathkey: pathkey=" + cpath + ", key=" + key);
                    stat.IniWriteValue("PATHKEY", "PATHKEY", "");
                    return "";
                }
                return value;
            }
            catch (Exception exp)
            {
                debugLog("ERROR", "getMirrorValue error, message = " + exp.Message + ", stack trace = " + exp.StackTrace);
                // Errors read as "no value", indistinguishable from an absent one.
                return "";
            }
        }

        /// <summary>Removes the mirror records kept for the items inside a folder; "1" when none are left.</summary>
        private string deleteMirror(string path)
        {
            try
            {
                // When GetMirrorFolder yields "" or the folder is absent there is nothing to
                // delete and the result is still "1"; otherwise the exception message is returned,
                // so callers compare with "1".
                string folder = GetMirrorFolder(path);
                if (folder != "" && Directory.Exists(folder)) Directory.Delete(folder, true);
                return "1";
            }
            catch (Exception ex)
            {
                debugLog("ERROR", "deleteMirror error:" + path + " " + ex.Message);
                return ex.Message;
            }
        }

        private void removeMirrorFolder(string path)
        {
            // The result of deleteMirror is discarded.
            deleteMirror(path);
        }

        /// <summary>
        /// Moves the mirror records of a renamed folder's items, its subfolders' included, to the
        /// folder's new path, and points their PATHKEY at it.
        /// </summary>
        private void renameMirror(string oldPath, string newPath)
        {
            try
            {
                string from = GetMirrorFolder(oldPath);
                string to = GetMirrorFolder(newPath);
                // Nothing happens if either folder cannot be resolved or there are no records to
                // move.
                if (from == "" || to == "" || !Directory.Exists(from)) return;
                // Records already at the destination are replaced wholesale.
                if (Directory.Exists(to)) Directory.Delete(to, true);
                // Directory.Move needs the destination's parent to exist, so it is created first.
                Directory.CreateDirectory(to.Substring(0, to.LastIndexOf('\\')));
                Directory.Move(from, to);

                // Both prefixes take PATHKEY form: backslash separators, exactly one trailing
                // backslash, INI characters escaped, e.g. "C:\Old" becomes "C:\Old\".
                string oldKey = (oldPath.Replace(Path.DirectorySeparatorChar, '\\').TrimEnd('\\') + "\\").Replace("=", "*?").Replace("[", "*<").Replace("]", "*>");
                string newKey = (newPath.Replace(Path.DirectorySeparatorChar, '\\').TrimEnd('\\') + "\\").Replace("=", "*?").Replace("[", "*<").Replace("]", "*>");
                // Every info file of this user in the moved tree, subfolders included, is visited.
                foreach (string infoPath in Directory.GetFiles(to, userID + "_-10000_info.eeesync", SearchOption.AllDirectories))
                {
                    IniFile info = new IniFile(infoPath);
                    string pathKey = info.IniReadValue("PATHKEY", "PATHKEY");
                    // The trailing backslash keeps "C:\Older\" from matching "C:\Old\"; a PATHKEY
                    // of "C:\Old\Sub\" becomes "C:\New\Sub\".
                    if (pathKey.StartsWith(oldKey, StringComparison.OrdinalIgnoreCase))
                        info.IniWriteValue("PATHKEY", "PATHKEY", newKey + pathKey.Substring(oldKey.Length));
                }
            }
            catch (Exception ex)
            {
                // Errors are only logged; the caller is not told the move failed.
                debugLog("ERROR", "renameMirror error:" + oldPath + " -> " + newPath + " " + ex.Message);
            }
        }
        #endregion

        #region backup chunk CRCs (<trunkFolderPath>\<fileID>.unique, [TRUNKVALUE] n=crc)
        private string getCRC32Value(string fileID, string fileSequence)
        {
            // Chunks are keyed by their sequence number as text in the file named after fileID.
            return new IniFile(trunkFolderPath + "\\" + fileID + ".unique").IniReadValue("TRUNKVALUE", fileSequence);
        }

        /// <summary>Forgets the stored chunk CRCs from chunk fileSequence on.</summary>
        private void ClearCRC32Value(string fileID, int fileSequence)
        {
            IniFile iniFile = new IniFile(trunkFolderPath + "\\" + fileID + ".unique");
            foreach (string k in iniFile.IniGetKeys("TRUNKVALUE"))
            {
                int n;
                // Keys that are not integers are left; e.g. keys 0 to 5 with fileSequence 3 lose
                // 3, 4 and 5, written as null.
                if (int.TryParse(k, out n) && n >= fileSequence) iniFile.IniWriteValue("TRUNKVALUE", k, null);
            }
        }
        #endregion

        #region registry
        private void setLastProcessingTime(string name)
        {
            // The invariant culture fixes '/' and ':' as separators, so the stored text does not
            // vary with the user's locale.
            setStatus(name, DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture));
        }

        /// <summary>Empties a problem list: 1 sync, 2 special folders, 3 backup (as updateProblemFileList).</summary>
        private void deleteProblemFiles(int ProblemFileType)
        {
            // Any type other than 2 or 3 empties the sync list.
            string list = ProblemFileType == 3 ? "Backup" : ProblemFileType == 2 ? "SyncS" : "Sync";
            try
            {
                RegistryKey key = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\ProblemFiles\" + list));
                // Only values are deleted; subkeys of the list are kept.
                foreach (string name in key.GetValueNames()) key.DeleteValue(name);
                key.Close();
            }
            catch (Exception e)
            {
                // A missing key surfaces here as an exception and is only logged.
                debugLog("ERROR", "deleteProblemFiles Error:" + e.Message);
            }
        }

        /// <summary>The change sequences last synced, per folder name under the user's ChangeSeq key.</summary>
        private void loadChangeSeq()
        {
            try
            {
                RegistryKey key = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\ChangeSeq"));
                // Missing values read as ""; the main folder is loaded first, so a later failure
                // leaves it set while some special folders keep their old values.
                lastChangeSeq = (string)key.GetValue(mainSyncFolder, "");
                // Slots without a display name are skipped and keep whatever they held.
                for (int i = 0; i < specialFolderListCount; i++)
                    if (!string.IsNullOrEmpty(specialFolderDisplayList[i]))
                        specialFolderLastChangeSeq[i] = (string)key.GetValue(specialFolderDisplayList[i], "");
                key.Close();
            }
            catch (Exception e)
            {
                debugLog("ERROR", "loadChangeSeq err:" + e.Message);
            }
        }

        private void saveChangeSeq()
        {
            try
            {
                RegistryKey key = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\ChangeSeq"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                // null becomes "" because RegistryKey.SetValue rejects null values.
                key.SetValue(mainSyncFolder, lastChangeSeq ?? "");
                for (int i = 0; i < specialFolderListCount; i++)
                    if (!string.IsNullOrEmpty(specialFolderDisplayList[i]))
                        key.SetValue(specialFolderDisplayList[i], specialFolderLastChangeSeq[i] ?? "");
                key.Close();
            }
            catch (Exception e)
            {
                debugLog("ERROR", "saveChangeSeq err:" + e.Message);
            }
        }
        #endregion

        #region backup and statistics
        /// <summary>
        /// Uploads every backup item: a folder is created under the PC's backup folder and walked,
        /// a file goes straight into it.
        /// </summary>
        internal void scanBackupFolders()
        {
            debugLog("INFO", "scanBackupFolders start !!");
            // Holds locker3 for the whole scan, so other code locking it waits until all items are
            // done.
            lock (locker3)
            {
                // The flag is set back to "0" only after every item; an exception thrown from an
                // upload leaves it at "1" and the times unset.
                setStatus("BackupScanStatus", "1");
                // The backup problem list is emptied first, so entries from earlier runs do not
                // remain.
                deleteProblemFiles(3);
                for (int m = 0; m < backupFolderListCount; m++)
                {
                    string path = backupFolderLocalPathList[m];
                    debugLog("INFO", "Scan a backup item start:" + path);
                    // Items that no longer exist as folder or file are skipped after the log line;
                    // both kinds go under PCFolderID.
                    if (Directory.Exists(path))
                        uploadFolder(path, PCFolderID, true, false, false, false, 0, "");
                    else if (File.Exists(path))
                        uploadFile(path, PCFolderID, true, false, true, false);
                }
                setStatus("BackupScanStatus", "0");
                setLastProcessingTime("LastBackupScanTime");
                // Scan time and backup time get the same moment.
                setLastProcessingTime("LastBackupTime");
            }
        }

        /// <summary>Drops the backup items whose file or folder is gone, as loadBackupRules does at sign-in.</summary>
        internal void scanBackupRuleExist()
        {
            try
            {
                RegistryKey setting = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupSetting\BackupRule"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                RegistryKey rules = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupRule"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                // Value names under BackupSetting\BackupRule are the item paths themselves.
                foreach (string path in setting.GetValueNames())
                {
                    if (File.Exists(path) || Directory.Exists(path)) continue;
                    debugLog("BACKUPINFO", "Scan a backup item " + path + " not Exists");
                    setting.DeleteValue(path, false);
                    // The matching BackupRule entry goes only when its value is "0"; entries with
                    // other values are kept.
                    if ((string)rules.GetValue(path, "") == "0") rules.DeleteValue(path, false);
                }
                setting.Close();
                rules.Close();
            }
            catch (Exception e)
            {
                debugLog("ERROR", "scanBackupRuleExist error:" + e.Message);
            }
        }

        /// <summary>
        /// Counts the files and sizes of the sync, special and backup folders afresh into the
        /// user's Stat key (the statistics pass of scanAFolder); GetStat is "1" while it runs.
        /// </summary>
        internal void getStat()
        {
            // The flag is reset after the catch, so GetStat returns to "0" even when counting
            // fails.
            setGetStat("1");
            try
            {
                RegistryKey stat = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\Stat"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                // Every per-root subkey is removed and each total restarts at the string "0"
                // before counting.
                foreach (string root in stat.GetSubKeyNames()) stat.DeleteSubKeyTree(root);
                foreach (string total in new string[] { "TotalFiles", "TotalSize", "ProcessedFiles", "ProcessedSize", "TotalFolders" })
                    stat.SetValue(total, "0");
                stat.Close();

                // Only the main folder is checked for existence; special and backup paths go
                // straight to scanAFolder.
                if (Directory.Exists(mainSyncFolderPath))
                    scanAFolder(mainSyncFolderPath, mainSyncFolderID, false, true, "FF", userID, 0, "", false);
                // The special folder lists are parallel arrays indexed by m, giving each folder
                // its own privilege, owner, size limit and extension list.
                for (int m = 0; m < specialFolderListCount; m++)
                    scanAFolder(specialFolderLocalPathList[m], specialFolderIDList[m], false, true, specialFolderPrivilegeList[m], specialFolderUserIDList[m], specialFolderFileSizeLimitList[m], specialFolderExtList[m], false);
                for (int m = 0; m < backupFolderListCount; m++)
                    scanAFolder(backupFolderLocalPathList[m], getFolderID(backupFolderLocalPathList[m]), true, true, "FF", userID, 0, "", false);
            }
            catch (Exception e)
            {
                debugLog("ERROR", "getStat error:" + e.Message);
            }
            setGetStat("0");
        }
        #endregion
    }
}
