/*
 * Uploads one local file to the server as a sync or backup item and returns an integer status. It
 * first filters the file through rules, account settings, mirror records from getMirrorValue and
 * the file's write time. It then asks the getentryinfo endpoint about an entry with the same name
 * or stored id, and either rebuilds the mirror records, uploads as "system.new", or uploads over
 * an existing entry id. A copy at UploadTempFilePath is sent through a fresh webUpload per attempt
 * until a response arrives. The response status selects an error path or the success bookkeeping:
 * mirror values, recent lists, counters, etagString and lostFileList.
 */
namespace RalvoRio.Lorravel
{
	using System;
	using System.IO;
	using System.Data;
	using System.Xml;
	using System.Windows.Forms;
    using System.Threading;
    using Microsoft.Win32;
    using Obsaza.Utility;

    internal partial class BulkProcess
    {
        /// <summary>
        /// Returns 0 after a successful upload. Returns -1000 when the file needs no upload, -999
        /// for skips and failures, -218 for a non-numeric parentFolderID and -400 for a blocked
        /// extension. Returns -10 when the temp copy fails, 221 from the local size limit, and
        /// otherwise the server's status code. computeStat skips the folder-id and settings checks
        /// and ignores the do-not-sync flag. isTriggered adds a write-open probe before reading
        /// server data. UploadTempFilePath is where the file is copied before sending.
        /// </summary>
        public int uploadFile_O(
                                string fileFullPath,
                                string parentFolderID,
                                bool isBackup,
                                bool computeStat,
                                bool lastFile,
                                bool isTriggered,
                                string UploadTempFilePath)
        {
            // Only the numeric form of the id is checked. A value such as "12a" or one beyond
            // Int32 range makes Convert.ToInt32 throw, which ends the call with -218 before any
            // other work.
            if (!computeStat)
            {
                try
                {
                    Convert.ToInt32(parentFolderID);
                }
                catch
                {
                    debugLog("ERROR!", "parentFolderID error: " + parentFolderID);
                    return -218;
                }
            }

            // Assigned only from the temp copy's last write time, and compared at the end with the
            // source file's last write time.
            DateTime localLastModifiedTimeStamp;

            string message;
            string response = "";

            FileStream fs = null;

            string fileID = "";
            string fileIDFromParent;

            long fileSize;
            FileInfo fileInfo;
            String tempFile;
            string fileName;

            string modifiedTime;
            string isLostFile;
            string notSyncFlag;
            string isRecoverySync;
            string inUserId;

            // Stays empty if the conversion below fails. For example, a write time earlier than
            // unix_start_time gives negative seconds, which Convert.ToUInt64 rejects with an
            // OverflowException.
            string localModifiedTime = "";
            bool isLFileFound = false;
            string lostFileItem;

            // These two rule exits return -999 without calling setLockedFile, unlike the settings
            // exits that follow.
            if (!CheckBackupRules(fileFullPath))
            {
                debugLog("Error", "file not in rules" + fileFullPath);
                return -999;
            }
            else if (isBackup && CheckBackupExcluRule(fileFullPath))
            {
                debugLog("INFO", fileFullPath + " is backup file and is in exclude list, abort uploading.");
                return -999;
            }

            // Each check clears the locked-file marker and returns -999. The checks are: backup
            // turned off, real-time backup off for a backup file, sync disabled for a sync file,
            // or a backup past its scheduled stop time.
            if (!computeStat)
            {
                if (getBackupEnable() == "0")
                {
                    setLockedFile("", isBackup);
                    return -999;
                }
                if (!getRealBackEnable() && isBackup)
                {
                    setLockedFile("", isBackup);
                    return -999;
                }
                if (getDisableSync() == "1" && !isBackup)
                {
                    setLockedFile("", isBackup);
                    return -999;
                }
                if (checkIfNeedDropBackupBecauseofScheduleStopTime() && isBackup)
                {
                    setLockedFile("", isBackup);
                    return -999;
                }
            }

            // inUserId is taken from the path. When it is set and differs from userID, the
            // getentryinfo requests below send it in place of the account's own userID.
            inUserId = GetspecialFolderUerId(fileFullPath);
            if (!File.Exists(fileFullPath))
            {
                setLockedFile("", isBackup);
                debugLog("INFO", "file does not exist, abort this upload");
                return -999;
            }

            fileInfo = new FileInfo(fileFullPath);
            tempFile = UploadTempFilePath;
            // modifiedTime is the write stamp recorded at the last successful processing. It is
            // compared as a string with the current stamp, so both must use the same whole-second
            // format.
            modifiedTime = getMirrorValue("FILE_MODIFIEDTIME", fileFullPath);
            // Despite its name, isLostFile holds the stored FILE_ID of this path. It is later
            // matched against lostFileList and used as the entry id to overwrite.
            isLostFile = getMirrorValue("FILE_ID", fileFullPath);
            notSyncFlag = getMirrorValue("FILE_NOTSYNC", fileFullPath);
            // A do-not-sync flag only blocks the file while its write stamp still equals the
            // recorded one. If the file has changed since, the flag and presentation are reset and
            // processing goes on. When computeStat is true the flag is ignored entirely.
            if (notSyncFlag == "DO_NOT_SYNC_THIS_FILE")
            {
                if (!computeStat)
                {
                    debugLog("INFO", "DO_NOT_SYNC_THIS_FILE:" + fileFullPath);
                    // The stamp is whole seconds since unix_start_time. Convert.ToUInt64 rounds
                    // the double, so a write 90.7 seconds after unix_start_time becomes "91".
                    if (modifiedTime != Convert.ToString(Convert.ToUInt64((fileInfo.LastWriteTimeUtc - unix_start_time).TotalSeconds)))
                    {
                        setMirrorValue("FILE_NOTSYNC", fileFullPath, "");
                        setMirrorValue("PRESENTATION", fileFullPath, "0");
                    }
                    else
                    {
                        fileInfo = null;
                        setLockedFile("", isBackup);
                        return -999;
                    }
                }
            }
            try
            {
                localModifiedTime = Convert.ToString(Convert.ToUInt64((fileInfo.LastWriteTimeUtc - unix_start_time).TotalSeconds));
            }
            catch
            {
                debugLog("ERROR", "Invalid integer conversion.");
            }

            // A stored id that appears in lostFileList forces an upload even when the write stamp
            // is unchanged. The matching entry is removed from the list only after a successful
            // upload.
            for(int il=0; il<lostFileList.Count; il++)
            {
                lostFileItem = (string)lostFileList[il];
                if (isLostFile == lostFileItem)
                {
                    debugLog("INFO", "L file found:" + isLostFile);
                    isLFileFound = true;
                    break;
                }
            }
            // With an unchanged stamp and no lost-file match, nothing is sent. Presentation is
            // forced to "1" so the item shows as done.
            if ((modifiedTime == localModifiedTime) && (!isLFileFound))
            {
                fileInfo = null;
                if (getPresentation(fileFullPath) != "1")
                {
                    debugLog("INFO", "file is not modified but presentation is not 1, set to 1:" + fileFullPath);
                    changePresentation(fileFullPath, "1", isBackup, true);
                }
                setLockedFile("", isBackup);
                return -1000;//system.lasttimefail.notpresented
            }
            debugLog("DEBUG", "modifiedTime = " + modifiedTime);
            debugLog("DEBUG", "localModifiedTime = " + localModifiedTime);
            // The last argument to updateProblemFileList is 3 for backup files and 1 for sync
            // files here and in the later problem-list calls. This exit does not clear the
            // locked-file marker.
            if (!Is_UploadableFileExtension(fileFullPath))
            {
                if (isBackup)
                    updateProblemFileList(fileFullPath, "-400", 3);
                else
                    updateProblemFileList(fileFullPath, "-400", 1);
                debugLog("INFO", "uploadFile_O not upload by UploadableFileExtension rule:" + fileFullPath);
                return -400;//not upload by Uploadable File Extension rule
            }
            // This clear also happens when computeStat left a do-not-sync flag in place above, so
            // the flag is removed for any file that reaches this point.
            setMirrorValue("FILE_NOTSYNC", fileFullPath, "");

            try
            {
                // Opening for write fails while another process holds the file. The catch then
                // waits five seconds and compares write times: a changed time means the file is
                // still being written, so the file is skipped with presentation "0". An unchanged
                // time lets the upload continue despite the failed open. The GetLastWriteTime
                // calls sit outside any inner try, so their exceptions leave this method.
                if (isTriggered)
                {
                    fs = File.Open(fileFullPath, FileMode.Open, FileAccess.Write);
                    fs.Close();
                }
            }
            catch (Exception ee)
            {
                DateTime lastWriteBefore = File.GetLastWriteTime(fileFullPath);
                System.Threading.Thread.Sleep(5000);
                if (lastWriteBefore != File.GetLastWriteTime(fileFullPath))
                {
                    debugLog("INFO", "File is triggered and is opend, skip this change. :" + fileFullPath + ee.Message);
                    changePresentation(fileFullPath, "0", isBackup, true);
                    setLockedFile("", isBackup);
                    return -999;
                }
            }

            // etagString is shared state sent as the scrip value in every getentryinfo request. It
            // is replaced by the server's scrip after each successful query.
            if (etagString == "")
                etagString = "system.new";

            // fileInfo is set to null after this point. Later steps that need file data create a
            // new FileInfo or call File methods.
            fileSize = fileInfo.Length;
            fileName = Path.GetFileName(fileFullPath);
            modifiedTime = Convert.ToString(Convert.ToUInt64((fileInfo.LastWriteTimeUtc - unix_start_time).TotalSeconds));
            fileInfo = null;

            // These defaults drive the upload when the server knows nothing about the file. In
            // that case webUpload.fileID becomes "system.new", headVersion stays "1", and empty
            // server size and time never match local values.
            string serverFileSize, lastwritetime, headVersion;
            serverFileSize = lastwritetime = "";
            headVersion = "1";
            isRecoverySync = "system.new";

            string fileidxml;
            if (isBackup)
            {
                fileidxml = "<computerseq>" + ComputerSeq + "</computerseq>";
            }
            else
            {
                fileidxml = "";
            }


            //report to UI; file begins to upload
            if (getPresentation(fileFullPath) == "0")
            {
                changePresentation(fileFullPath, "0", isBackup, true);
            }
            if (ShowAllLog) debugLog("INFO", "uploadFile Start 1 - " + fileName);
            try
            {
                XmlDocument xDoc = new XmlDocument();
                XmlNodeList itemList = null;

                bool isGetInfoFromLocalInfo = false;

                // The server lookup is by file name under parentFolderID. The sentinel
                // "NETWORK_ERROR" aborts with -999, while an empty result means no entry of that
                // name exists.
                fileIDFromParent = getCurrentFileID(parentFolderID, fileName, inUserId);
                if (fileIDFromParent == "NETWORK_ERROR")
                {
                    debugLog("ERROR", "network error. fetch fileid from server failed.");
                    setLockedFile("", isBackup);
                    return -999;
                }

                // This branch covers a path with no stored id, or a server with no entry of that
                // name. Only the first case, where the server does have a named entry, is queried
                // further. Otherwise isRecoverySync stays "system.new".
                if (isLostFile == "" || fileIDFromParent == "")
                {
                    if (!string.IsNullOrEmpty(fileIDFromParent))
                    {
                        //for the case that hypersyncfolder is off, folders inside hypersyncfolder could have incorrect id.
                        if (string.IsNullOrEmpty(inUserId) || userID == inUserId)
                        {
                            message = "<getentryinfo><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><entryid>" + fileIDFromParent + "</entryid><isfolder>0</isfolder><userid>" + userID + "</userid></getentryinfo>";
                        }
                        else
                        {
                            message = "<getentryinfo><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><entryid>" + fileIDFromParent + "</entryid><isfolder>0</isfolder><userid>" + inUserId + "</userid></getentryinfo>";
                        }
                        response = postData(SURL1.infoRelayURL + "/fsentry/getentryinfo/", message, isBackup);
                        // Success is detected by a plain substring search, not by parsing the
                        // response. A failed query leaves isRecoverySync at "system.new", so the
                        // file is uploaded as new.
                        if (response.IndexOf("<status>0</status>") != -1)
                        {
                            xDoc.LoadXml(response);
                            XmlNodeList fileInfoNodeList1 = xDoc.SelectNodes("getentryinfo");
                            etagString = fileInfoNodeList1.Item(0).SelectNodes("scrip").Item(0).InnerText;
                            headVersion = fileInfoNodeList1.Item(0).SelectNodes("headversion").Item(0).InnerText;
                            // A missing filesize or x-timeforsynccheck node makes Item(0) return
                            // null and the InnerText access throw. The catch then sets
                            // lastwritetime "0" and serverFileSize "", so the comparison below
                            // cannot match and the file is uploaded.
                            if (fileInfoNodeList1.Item(0).SelectNodes("attribute").Item(0).InnerText != "")
                            {
                                try
                                {
                                    itemList = fileInfoNodeList1.Item(0).SelectNodes("attribute");
                                    serverFileSize = fileInfoNodeList1.Item(0).SelectNodes("filesize").Item(0).InnerText;
                                    lastwritetime = itemList.Item(0).SelectNodes("x-timeforsynccheck").Item(0).InnerText;
                                }
                                catch (System.Exception ex)
                                {
                                    lastwritetime = "0";
                                    serverFileSize = "";
                                }
                            }
                            debugLog("INFO", "get file info from server ok!");
                            // Both sides are compared as strings. For example, a local stamp
                            // "1700000000" with server x-timeforsynccheck "1700000000", and a file
                            // size of 2048 against server filesize "2048", rebuilds the mirror
                            // records from the server entry and returns -1000 without uploading. A
                            // lost-file match always falls through to an upload.
                            if ((localModifiedTime == lastwritetime) && System.Convert.ToString(fileSize) == serverFileSize && (!isLFileFound))
                            {
                                debugLog("INFO", "file info is identical to server info, rebuild local mirror info...");
                                fileInfo = new FileInfo(fileFullPath);
                                setMirrorValue("FILE_MODIFIEDTIME", fileFullPath, Convert.ToString(Convert.ToUInt64((fileInfo.LastWriteTimeUtc - unix_start_time).TotalSeconds)));
                                setMirrorValue("FILE_ID", fileFullPath, fileIDFromParent);
                                setMirrorValue("FILE_LASTPROCESSINGTIME", fileFullPath, Convert.ToString(System.DateTime.Now));
                                setMirrorValue("FILE_DEVICE", fileFullPath, SimpleBase64.Encode(getMachineName()));
                                setMirrorValue("FILE_HEADVERSION", fileFullPath, headVersion);
                                changePresentation(fileFullPath, "1", isBackup, true);
                                fileInfo = null;
                                debugLog("INFO", "rebuild local mirror info ok!");
                                setLockedFile("", isBackup);
                                return -1000;//system.fileRsyncedNotPresented
                            }
                            else
                            {
                                // On a mismatch, a backup file keeps "system.new" and is uploaded
                                // as a new entry. A sync file targets the existing entry by
                                // setting isRecoverySync to the server's id.
                                if (isBackup)
                                {
                                    debugLog("BACKUPINFO", "this is a backup file, server has the file, but local has no record.  upload it!");
                                    
                                }
                                else
                                {
                                    isRecoverySync = fileIDFromParent;
                                }
                            }
                        }
                    }
                }
                else
                {
                    if (ShowAllLog) debugLog("INFO", "uploadFile Start 2 - " + fileName);
                    // This is reachable only when getMirrorValue returned null, because an empty
                    // string takes the branch above. In that case isRecoverySync becomes that null
                    // value.
                    if (string.IsNullOrEmpty(isLostFile))
                    {
                        if (getCurrentFileID(parentFolderID, Path.GetFileName(fileFullPath), inUserId) != "")
                        {
                            isRecoverySync = isLostFile;
                        }
                    }
                    else
                    {
                        //for the case that hypersyncfolder is off, folders inside hypersyncfolder could have incorrect id.
                        if (string.IsNullOrEmpty(inUserId) || userID == inUserId)
                        {
                            message = "<getentryinfo><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><entryid>" + isLostFile + "</entryid><isfolder>0</isfolder><userid>" + userID + "</userid></getentryinfo>";
                        }
                        else
                        {
                            message = "<getentryinfo><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><entryid>" + isLostFile + "</entryid><isfolder>0</isfolder><userid>" + inUserId + "</userid></getentryinfo>";
                        }
                        // This queries the server entry by the stored id. If that query fails but
                        // the name lookup still finds an entry, the stored id is used as the
                        // upload target.
                        response = postData(SURL1.infoRelayURL + "/fsentry/getentryinfo/", message, isBackup);
                        if (response.IndexOf("<status>0</status>") == -1)
                        {
                            if (getCurrentFileID(parentFolderID, Path.GetFileName(fileFullPath), inUserId) != "")
                            {
                                //change file not found to Lfile
                                isRecoverySync = isLostFile;
                            }
                        }
                        else
                        {
                            xDoc.LoadXml(response);
                            XmlNodeList fileInfoNodeList1 = xDoc.SelectNodes("getentryinfo");
                            etagString = fileInfoNodeList1.Item(0).SelectNodes("scrip").Item(0).InnerText;
                            // An empty attribute node sets lastwritetime "0". That guarantees the
                            // match test below fails, and gives the ordering test a numeric value.
                            if (fileInfoNodeList1.Item(0).SelectNodes("attribute").Item(0).InnerText != "")
                            {
                                try
                                {
                                    itemList = fileInfoNodeList1.Item(0).SelectNodes("attribute");
                                    serverFileSize = fileInfoNodeList1.Item(0).SelectNodes("filesize").Item(0).InnerText;
                                    lastwritetime = itemList.Item(0).SelectNodes("x-timeforsynccheck").Item(0).InnerText;
                                    headVersion = fileInfoNodeList1.Item(0).SelectNodes("headversion").Item(0).InnerText;
                                }
                                catch (System.Exception ex)
                                {
                                    lastwritetime = "0";
                                    serverFileSize = "";
                                }
                            }
                            else
                            {
                                lastwritetime = "0";
                            }
                            debugLog("INFO", "get file info from server ok!");
                            // When the server entry matches, the mirror records are rebuilt with
                            // the stored id rather than a newly looked-up one.
                            if ((localModifiedTime == lastwritetime) && System.Convert.ToString(fileSize) == serverFileSize && (!isLFileFound))
                            {
                                debugLog("INFO", "file info is identical to server info, rebuild local mirror info...");
                                fileInfo = new FileInfo(fileFullPath);
                                setMirrorValue("FILE_MODIFIEDTIME", fileFullPath, Convert.ToString(Convert.ToUInt64((fileInfo.LastWriteTimeUtc - unix_start_time).TotalSeconds)));
                                setMirrorValue("FILE_ID", fileFullPath, isLostFile);
                                setMirrorValue("FILE_LASTPROCESSINGTIME", fileFullPath, Convert.ToString(System.DateTime.Now));
                                setMirrorValue("FILE_DEVICE", fileFullPath, SimpleBase64.Encode(getMachineName()));
                                setMirrorValue("FILE_HEADVERSION", fileFullPath, headVersion);
                                changePresentation(fileFullPath, "1", isBackup, true);
                                fileInfo = null;
                                debugLog("INFO", "rebuild local mirror info ok!");
                                setLockedFile("", isBackup);
                                return -1000;//system.fileRsyncedNotPresented
                            }
                            else
                            {
                                // The stamps are compared as numbers. For example, local
                                // 1700000000 against server 1700000500 means the local copy is
                                // older: a sync file then targets fileIDFromParent. A local stamp
                                // equal to or newer than the server's targets the stored id. An
                                // empty localModifiedTime makes Convert.ToUInt64 throw, which ends
                                // in the outer catch with -999.
                                if (Convert.ToUInt64(localModifiedTime) < Convert.ToUInt64(lastwritetime))
                                {
                                    if (isBackup)
                                    {
                                        debugLog("INFO", "file info is NOT identical to server info, upload this file to server...");
                                    }
                                    else
                                    {
                                        isRecoverySync = fileIDFromParent;
                                    }
                                }
                                else
                                {
                                    if (!isBackup)
                                    {
                                        isRecoverySync = isLostFile;
                                    }
                                    else if (isBackup)
                                    {
                                        isRecoverySync = isLostFile;
                                    }
                                }
                            }
                        }
                    }
                }
                debugLog("INFO", "prepare to upload a file :" + fileFullPath);

                // From here on the file is shown as in progress. Success sets presentation back to
                // "1"; several error exits leave it at "0" or clear it.
                changePresentation(fileFullPath, "0", isBackup, true);

                // report to OnProcessingUploadFile registry.
                updateOnProcessingFileValue("OnProcessingUploadFile", "FilePath", fileFullPath);
                updateOnProcessingFileValue("OnProcessingUploadFile", "FileSize", getFileSize(fileFullPath).ToString());
                if (isBackup)
                    updateOnProcessingFileValue("OnProcessingUploadFile", "isBackup", "1");
                else
                    updateOnProcessingFileValue("OnProcessingUploadFile", "isBackup", "0");

                updateOnProcessingFileValue("OnProcessingUploadFile", "addTotal", "");

                //report to OnProcessingBackupFile registry.
                if (isBackup)
                {

                    updateOnProcessingFileValue("OnProcessingBackupFile", "FilePath", fileFullPath);
                    updateOnProcessingFileValue("OnProcessingBackupFile", "FileSize", getFileSize(fileFullPath).ToString());
                }
                else if (fileFullPath.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                {
                    //report to OnProcessingMySyncFolderFile registry.
                    updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Direction", "UPLOAD");
                    updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FilePath", fileFullPath);
                    updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FileSize", getFileSize(fileFullPath).ToString());
                }

                string fileAttribute;
                fileAttribute = "";
                FileInfo fileInfo2 = new FileInfo(fileFullPath);
                // The flags enum is formatted and lower-cased. For example, ReadOnly plus Archive
                // becomes "readonly, archive", which is sent as the finfo attribute.
                fileAttribute = fileInfo2.Attributes.ToString().ToLower();

                //local handle 221 status
                try
                {
                    // maxfilesize is in megabytes, and a value of 0 or below turns the check off.
                    // For example, "100" allows up to 104857600 bytes, so a 104857601-byte file is
                    // listed with status 221 and returns 221 without clearing the lock. A parse
                    // failure is only logged and the upload proceeds.
                    if (Int64.Parse(maxfilesize)>0)
                        if (getFileSize(fileFullPath) > Int64.Parse(maxfilesize) * 1048576)
                        {
                            debugLog("INFO", "local file size check status 221.");
                            if (isBackup)
                                updateProblemFileList(fileFullPath, "221", 3);
                            else
                                updateProblemFileList(fileFullPath, "221", 1);
                            return 221;
                        }
                }
                catch (Exception ex)
                {
                    debugLog("ERROR", "local handle 221 status error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
                }

                // time stamp of the file
                try
                {
                    // File.Copy without the overwrite flag throws if tempFile already exists.
                    // That, like any copy failure, lists the file with -10 and returns -10.
                    File.Copy(fileFullPath, tempFile);
                    // The copy's write time is captured before the upload. It is compared with the
                    // source file after the upload to detect writes that happened in between.
                    localLastModifiedTimeStamp = File.GetLastWriteTime(tempFile);

                    // This clears attributes such as read-only on the copy. Without it, the
                    // read/write open probe below would fail for a read-only source.
                    File.SetAttributes(tempFile, FileAttributes.Normal);
                }
                catch (Exception ex)
                {
                    debugLog("ERROR", "copy temp file error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
                    if (isBackup)
                        updateProblemFileList(fileFullPath, "-10", 3);
                    else
                        updateProblemFileList(fileFullPath, "-10", 1);
                    xDoc = null;
                    setLockedFile("", isBackup);
                    return -10;
                }

                // check file open / lock first

                try
                {
                    // File.Open with only FileMode.Open requests read/write access. A failure
                    // returns -999 and leaves the temp copy in place.
                    fs = File.Open(tempFile, FileMode.Open);
                    fs.Close();
                }
                catch
                {
                    debugLog("ERROR", "uploadFile error: open temp file error");
                    setLockedFile("", isBackup);
                    return -999;
                }

                // uploads now

                if (ShowAllLog) debugLog("INFO", "uploadFile webupload Start  - " + fileName);
                bool uploadSuccess = false;
                int responseEmptyRetryCount = 0;
                string hashValue = "";
                // The loop runs until webUpload returns a non-empty string. It exits early only
                // when isStopOpNow reports a stop or the source file disappears, and each attempt
                // uses a new webUpload filled from this instance's session fields.
                while (!uploadSuccess)
                {

                    webUpload webUpload = new webUpload();
                    webUpload.strWorkID = strWorkID;
                    webUpload.ShowAllLog = ShowAllLog;
                    webUpload.PrivateOpenIDLogin = PrivateOpenIDLogin;
                    webUpload.strProductFullName = strProductFullName;
                    webUpload.strPanelAPFileName = strPanelAPFileName;
                    webUpload.strProductName = strProductName;

                    webUpload.attributeString = "";

                    // itemList is set only when a server attribute node was read above. Its
                    // creation, access, write and sync-check times, finfo and machine name are
                    // overwritten in place, and each assignment skips a node that is absent. If
                    // the list is empty, attributeString stays "".
                    if (itemList != null)
                    {
                        if (itemList.Count > 0)
                        {
                            try
                            {
                                itemList.Item(0).SelectNodes("creationtime").Item(0).InnerText = modifiedTime;
                            }
                            catch { }
                            try
                            {
                                itemList.Item(0).SelectNodes("lastaccesstime").Item(0).InnerText = modifiedTime;
                            }
                            catch { }
                            try
                            {
                                itemList.Item(0).SelectNodes("lastwritetime").Item(0).InnerText = modifiedTime;
                            }
                            catch { }
                            try
                            {
                                itemList.Item(0).SelectNodes("finfo").Item(0).InnerText = fileAttribute;
                            }
                            catch { }
                            try
                            {
                                itemList.Item(0).SelectNodes("x-timeforsynccheck").Item(0).InnerText = modifiedTime;
                            }
                            catch { }
                            try
                            {
                                itemList.Item(0).SelectNodes("x-machinename").Item(0).InnerText = SimpleBase64.Encode(getMachineName());
                            }
                            catch { }
                            try
                            {
                                webUpload.attributeString = itemList.Item(0).InnerXml;

                            }
                            catch { }
                        }
                    }
                    else if (webUpload.attributeString == "")
                    {
                        // Without server attributes, the attribute XML is built from scratch. The
                        // local write stamp fills all three time fields and x-timeforsynccheck.
                        webUpload.attributeString =
                             "<creationtime>" + modifiedTime + "</creationtime>" +
                             "<lastaccesstime>" + modifiedTime + "</lastaccesstime>" +
                             "<lastwritetime>" + modifiedTime + "</lastwritetime>" +
                             "<finfo>" + fileAttribute + "</finfo>" +
                             "<x-timeforsynccheck>" + modifiedTime + "</x-timeforsynccheck>" +
                             "<x-machinename>" + SimpleBase64.Encode(getMachineName()) + "</x-machinename>";
                    }
                    webUpload.userID = userID;
                    webUpload.inUserId = inUserId;
                    webUpload.tokenString = tokenString;
                    webUpload.filePath = tempFile;
                    webUpload.originalFilePath = fileFullPath;
                    debugLog("INFO", "webupload.originalFilePath:" + webUpload.originalFilePath);
                    webUpload.fileName = fileName;
                    webUpload.base64FileName = SimpleBase64.Encode(fileName);
                    webUpload.parentFolderID = parentFolderID;
                    webUpload.progressValue = 0;
                    // The value is "system.new" for a new entry, or the server entry id chosen
                    // above for an overwrite.
                    webUpload.fileID = isRecoverySync;
                    debugLog("INFO", "webupload.fileID:" + webUpload.fileID);
                    webUpload.sid = GetSID(isBackup);
                    webUpload.stringProgKey = stringProgKey;
                    webUpload.isBackup = isBackup;
                    webUpload.versionString = versionString;
                    webUpload.stringManufacturer = stringManufacturer;
                    webUpload.stringProductName = stringProductName;
                    webUpload.SURL1 = SURL1;
                    webUpload.inlastCommand = inlastCommand;
                    webUpload.mainSyncFolderPath = mainSyncFolderPath;
                    webUpload.specialFolderDisplayList = specialFolderDisplayList;
                    webUpload.specialFolderIDList = specialFolderIDList;
                    webUpload.specialFolderListCount = specialFolderListCount;
                    webUpload.specialFolderLocalPathList = specialFolderLocalPathList;
                    webUpload.specialFolderLastChangeSeq = specialFolderLastChangeSeq;
                    webUpload.isLostFile = isLFileFound;
                    debugLog("INFO", "webupload uploadAFile");
                    response = webUpload.uploadAFile();
                    // A connection failure recorded on the webUpload's SURL1 is copied to this
                    // instance's SURL1. This only ever sets the flag; it never clears it.
                    if (webUpload.SURL1.inwebRelayURL_lastConnFail) SURL1.inwebRelayURL_lastConnFail = true;
                    hashValue = webUpload.hashValue;
                    webUpload = null;

                    // Retries 1 through 20 pause 3 seconds each. From retry 21 on, each pause is
                    // up to 600 one-second sleeps, about 10 minutes, and ends early if isStopOpNow
                    // turns true; the loop then tries again.
                    if (response != "")
                        uploadSuccess = true;
                    else
                    {
                        responseEmptyRetryCount++;

                        if (isStopOpNow(isBackup))
                        {
                            // The lock is cleared here, as on the file-missing exit below.
                            setLockedFile("", isBackup);
                            return -999;
                        }
                        if (!File.Exists(fileFullPath))
                        {
                            setLockedFile("", isBackup);
                            debugLog("INFO", "file does not exist, abort this upload");
                            return -999;
                        }
                        if (responseEmptyRetryCount <= 20)
                        {
                            System.Threading.Thread.Sleep(3000);
                        }
                        else
                        {
                            for (int rc = 0; rc < 600; rc++)
                            {
                                if (ShowAllLog) debugLog("Error", "uploading error, retry:" + rc.ToString());
                                if (isStopOpNow(isBackup))
                                {
                                    break;
                                }
                                System.Threading.Thread.Sleep(1000);
                            }
                        }
                    }
                }
                responseEmptyRetryCount = 0;
                // A response that is not well-formed XML throws here and is turned into -999 by
                // the outer catch.
                xDoc.LoadXml(response);
                if (ShowAllLog) debugLog("Info", "uploadFile1 responseXML:" + response);
                // The checks are substring tests in a fixed order, and the first match wins.
                // Statuses 271, 220 and 221 delete the temp copy, call ClearTransID with the hash
                // from the last attempt, and return the status without clearing the lock.
                if (response.IndexOf("<status>271</status>") != -1)
                {
                    debugLog("Error", "Server return 271. Processing error handling...");

                    xDoc = null;
                    File.Delete(tempFile);
                    try
                    {
                        ClearTransID(fileFullPath, hashValue);
                    }
                    catch { }

                    return 271;
                }
                else if (response.IndexOf("<status>220</status>") != -1)
                {
                    debugLog("Error", "Server return 220. Processing error handling...");
                    xDoc = null;
                    File.Delete(tempFile);
                    try
                    {
                        ClearTransID(fileFullPath, hashValue);
                    }
                    catch { }
                    return 220;
                }
                else if (response.IndexOf("<status>221</status>") != -1)
                {
                    debugLog("Error", "Server return 221. Processing error handling...");
                    xDoc = null;
                    File.Delete(tempFile);
                    try
                    {
                        ClearTransID(fileFullPath, hashValue);
                    }
                    catch { }
                    return 221;
                }
                else if (response.IndexOf("<status>224</status>") != -1)
                {
                    debugLog("Error", "Server return 224. Processing error handling...");
                    xDoc = null;
                    // Status 224 marks the file and its folder unpresented, clears the lock, sets
                    // sync disabled, turns real-time backup off, and sets the PC224 registry value
                    // before sending MSG5. A registry or message failure still returns 224.
                    setMirrorValue("PRESENTATION", System.IO.Path.GetDirectoryName(fileFullPath), "0");
                    setMirrorValue("PRESENTATION", fileFullPath, "0");
                    setLockedFile("", isBackup);
                    setDisableSync("1");
                    setRealBackEnable(false);
                    File.Delete(tempFile);
                    try
                    {
                        RegistryKey oKey;
                        oKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                        oKey.SetValue("PC224", "1");
                        sendBubbleMessage(MSG5);
                    }
                    catch
                    {
                        debugLog("Error", "Server return 224.");
                        return 224;
                    }
                    return 224;

                }
                else if (response.IndexOf("<status>242</status>") != -1)
                {
                    // Status 242 keeps the temp copy and sets the PC242 registry value. It then
                    // scans the business rule subkeys for the folder that prefixes this path. If
                    // none matches, busfolderfullpath holds the last subkey's path, or "" when
                    // there are no subkeys, and that path is what goes onto the problem list.
                    debugLog("Error", "Server return 242.");
                    xDoc = null;
                    setLockedFile("", isBackup);
                    try
                    {
                        RegistryKey oKey;
                        oKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                        oKey.SetValue("PC242", "1");

                        string busfolderfullpath = "";
                        try
                        {
                            RegistryKey mKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting\\Business\\Rule"));
                            string[] mSubtKeyItems = mKey.GetSubKeyNames();
                            foreach (string mSubKeyItem in mSubtKeyItems)
                            {
                                try
                                {
                                    RegistryKey oSubKey = mKey.OpenSubKey(mSubKeyItem);
                                    busfolderfullpath = Business_BusinessFolderPath + oSubKey.GetValue("EntryNameOrAlias", "") + "\\";
                                }
                                catch (Exception ex2)
                                {
                                }
                                if ((fileFullPath.ToLower(System.Globalization.CultureInfo.CurrentUICulture)).IndexOf(busfolderfullpath.ToLower(System.Globalization.CultureInfo.CurrentUICulture)) == 0)
                                {
                                    break;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                        }
                        updateProblemFileList(busfolderfullpath, "242", 1);
                    }
                    catch
                    {
                        debugLog("Error", "Server return 242.");
                        return 242;
                    }
                    return 242;
                }
                else if (response.IndexOf("<status>226</status>") != -1)
                {
                    // Status 226 deletes the temp copy, sets PC226 and sends MSG4. Unlike 224, it
                    // leaves the sync settings and the locked-file marker unchanged.
                    debugLog("Error", "Server return 226. Processing error handling...");
                    xDoc = null;
                    File.Delete(tempFile);
                    try
                    {
                        RegistryKey oKey;
                        oKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                        oKey.SetValue("PC226", "1");
                        sendBubbleMessage(MSG4);

                    }
                    catch
                    {
                        debugLog("Error", "Server return 226.");
                        return 226;
                    }
                    return 226;

                }
                else if (response.IndexOf("<status>218</status>") != -1)
                {
                    //reset local mirror and retry upload mode
                    xDoc = null;
                    // Status 218 clears the parent folder's id and presentation, deletes the
                    // parent's mirror, and only then sets the parent's presentation to "0". In the
                    // reverse order, deleteMirror would erase that "0". Backup files also recreate
                    // the computer folder when CheckPCFolder reports it missing.
                    setMirrorValue("FOLDER_ID", System.IO.Path.GetDirectoryName(fileFullPath), "");
                    setMirrorValue("PRESENTATION", System.IO.Path.GetDirectoryName(fileFullPath), "");
                    setMirrorValue("PRESENTATION", fileFullPath, "");
                    setLockedFile("", isBackup);
                    File.Delete(tempFile);

                    deleteMirror(FSIO_GetFItemParentFolderPath(fileFullPath));

                    setMirrorValue("PRESENTATION", FSIO_GetFItemParentFolderPath(fileFullPath), "0");
                    
                    if (isBackup)
                    {
                        if (!CheckPCFolder())
                        {
                            PCFolderNotExist();
                        }
                    }
                    return 218;
                }
                else if (response.IndexOf("<status>0</status>") == -1)
                {
                    // A failed overwrite of a lost file marks its target id as unrecoverable
                    // before the status is extracted.
                    if (isLFileFound)
                    {
                        setClientUnrecoverableFile(isRecoverySync,isBackup,inUserId);
                    }

                    int returnValue;
                    returnValue = 0;
                    try
                    {
                        itemList = null;

                        // The element is chosen by which name first appears in the text, tested in
                        // the order init, resume, finish. For example,
                        // "<initbinaryupload><status>230</status></initbinaryupload>" returns 230.
                        // A missing element or a non-numeric status returns -999.
                        if (response.IndexOf("initbinaryupload") > -1)
                        {
                            itemList = xDoc.SelectNodes("initbinaryupload");
                        }
                        else if (response.IndexOf("resumebinaryupload") > -1)
                        {
                            itemList = xDoc.SelectNodes("resumebinaryupload");
                        }
                        else if (response.IndexOf("finishbinaryupload") > -1)
                        {
                            itemList = xDoc.SelectNodes("finishbinaryupload");
                        }

                        if (itemList == null)
                        {
                            returnValue = -999;
                        }
                        else if (itemList.Count > 0)
                        {
                            returnValue = System.Convert.ToInt16(itemList.Item(0).SelectNodes("status").Item(0).InnerText);
                        }
                        else
                        {
                            returnValue = -999;
                        }
                    }
                    catch
                    {
                        returnValue = -999;
                    }
                    setLockedFile("", isBackup);
                    File.Delete(tempFile);
                    return returnValue;
                }
                else
                {
                    itemList = null;
                    // On success the fileid comes from finishbinaryupload, or from
                    // initbinaryupload when no finish element is present.
                    itemList = xDoc.SelectNodes("finishbinaryupload");
                    if (itemList.Count == 0)
                    {
                        itemList = null;
                        itemList = xDoc.SelectNodes("initbinaryupload");
                    }
                }

                if (response.IndexOf("<status>0</status>") == -1)
                {
                    if (itemList.Count > 0)
                    {
                        string returnStatus = itemList.Item(0).SelectNodes("status").Item(0).InnerText;
                        if (isBackup)
                            updateProblemFileList(fileFullPath, returnStatus, 3);
                        else
                            updateProblemFileList(fileFullPath, returnStatus, 1);
                    }
                }
                else
                {
                    // The break right after Remove is required. Modifying the list during foreach
                    // would make the next enumerator step throw InvalidOperationException.
                    if (isLFileFound)
                    {
                        foreach (string lostFileItem2 in lostFileList)
                        {
                            lostFileItem = lostFileItem2;
                            if (lostFileItem == isRecoverySync)
                            {
                                lostFileList.Remove(isRecoverySync);
                                break;
                            }
                        }
                    }
                }

                if (isBackup)
                {
                    // Recent-list entries have the form name|local time|Base64 machine name|Base64
                    // full path. The counters track backup uploads and main-sync uploads, with
                    // triggered and scanned uploads counted separately.
                    updateRecentBackupFileList(fileName + "|" + DateTime.Now + "|" + SimpleBase64.Encode(getMachineName()) + "|" + SimpleBase64.Encode(fileFullPath));
                    triggerBackupUploadFileCount++;
                }
                // The prefix tests run in this order and only the first match is recorded. A
                // backup file can also be recorded here if its path lies in one of these folders.
                if (fileFullPath.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                {
                    updateRecentSyncFileList(fileName + "|" + DateTime.Now + "|" + SimpleBase64.Encode(getMachineName()) + "|" + SimpleBase64.Encode(fileFullPath));
                    if (isTriggered)
                        triggerMainSyncUploadFileCount++;
                    else
                        scanMainSyncUploadFileCount++;
                }
                else if (fileFullPath.ToLower().StartsWith(mainLocalCollaborationPath().ToLower()))
                {
                    updateRecentCollaborationFileList(fileName + "|" + DateTime.Now + "|" + SimpleBase64.Encode(getMachineName()) + "|" + SimpleBase64.Encode(fileFullPath));
                }
                else if (fileFullPath.ToLower().StartsWith(mainLocalTeamFolderPath().ToLower()))
                {
                    updateRecentTeamFileList(fileName + "|" + DateTime.Now + "|" + SimpleBase64.Encode(getMachineName()) + "|" + SimpleBase64.Encode(fileFullPath));
                }
                else if (fileFullPath.ToLower().StartsWith(mainLocalBusinessFolderPath().ToLower()))
                {
                    updateRecentBusinessFileList(Path.GetFileName(fileFullPath) + "|" + DateTime.Now + "|" + SimpleBase64.Encode(getMachineName()) + "|" + SimpleBase64.Encode(fileFullPath));
                }
                else { //special sync folder
                    // For special sync folders, only one whose display name equals the literal
                    // tested below is logged. That entry records the folder name, not the file.
                    for (int xh = 0; xh < specialFolderListCount; xh++)
                    {
                        if (fileFullPath.ToLower().StartsWith(specialFolderLocalPathList[xh].ToLower()))
                        {
                            if (specialFolderDisplayList[xh] == "IE_FAVORITES")
                            {
                                updateRecentSyncBookmarkList(specialFolderDisplayList[xh] + "|" + DateTime.Now + "|" + SimpleBase64.Encode(getMachineName()));
                                break;
                            }
                        }
                    }
                }

                // A response without a fileid node throws here and returns -999 from the outer
                // catch. By then the recent lists and counters have already been updated.
                fileID = itemList.Item(0).SelectNodes("fileid").Item(0).InnerText;

                debugLog("INFO", "upload file ok!:" + fileFullPath);

                if (isBackup)
                {
                    // The CRC is computed from the temp copy, so it has to run before the copy is
                    // deleted just below.
                    generateBackupCRC32Value(tempFile, fileID);
                }
                try
                {
                    // A failed delete is only logged; the lock is cleared and the mirror update
                    // still goes ahead.
                    File.Delete(tempFile);
                }
                catch (Exception ex)
                {
                    debugLog("ERROR", "program error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
                    xDoc = null;
                    setLockedFile("", isBackup);
                }

                // For an entry found by name, the server is queried again to refresh etagString
                // and headVersion after the upload. A new entry keeps the headVersion chosen
                // before the upload.
                if (string.IsNullOrEmpty(fileIDFromParent))
                { }
                else
                {
                    //for the case that hypersyncfolder is off, folders inside hypersyncfolder could have incorrect id.
                    if (string.IsNullOrEmpty(inUserId) || userID == inUserId)
                    {
                        message = "<getentryinfo><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><entryid>" + fileIDFromParent + "</entryid><isfolder>0</isfolder><userid>" + userID + "</userid></getentryinfo>";
                    }
                    else
                    {
                        message = "<getentryinfo><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><entryid>" + fileIDFromParent + "</entryid><isfolder>0</isfolder><userid>" + inUserId + "</userid></getentryinfo>";
                    }
                    response = postData(SURL1.infoRelayURL + "/fsentry/getentryinfo/", message, isBackup);
                    if (!(response.IndexOf("<status>0</status>") == -1))
                    {
                        xDoc.LoadXml(response);
                        XmlNodeList fileInfoNodeList1 = xDoc.SelectNodes("getentryinfo");
                        etagString = fileInfoNodeList1.Item(0).SelectNodes("scrip").Item(0).InnerText;
                        headVersion = fileInfoNodeList1.Item(0).SelectNodes("headversion").Item(0).InnerText;
                    }
                }
                fileInfo = new FileInfo(fileFullPath);
                // The stored stamp is read again from the source file, not taken from the value
                // captured before the upload. The parent folder id is also recorded for the file's
                // directory.
                setMirrorValue("FILE_MODIFIEDTIME", fileFullPath, Convert.ToString(Convert.ToUInt64((fileInfo.LastWriteTimeUtc - unix_start_time).TotalSeconds)));
                setMirrorValue("FILE_ID", fileFullPath, fileID);
                setMirrorValue("FOLDER_ID", System.IO.Path.GetDirectoryName(fileFullPath), parentFolderID);
                setMirrorValue("FILE_LASTPROCESSINGTIME", fileFullPath, Convert.ToString(System.DateTime.Now));
                setMirrorValue("FILE_DEVICE", fileFullPath, SimpleBase64.Encode(getMachineName()));
                setMirrorValue("FILE_HEADVERSION", fileFullPath, headVersion);
                changePresentation(fileFullPath, "1", isBackup, true);
                fileInfo = null;

                debugLog("INFO", "modify presentation ok:" + fileFullPath);
                xDoc = null;
                fs = null;
                setLockedFile("", isBackup);

                // check last write time of source and bak file, modify to 0 if do not match
                try
                {
                    DateTime newLastWriteTime = File.GetLastWriteTime(fileFullPath);
                    if (newLastWriteTime.Ticks != localLastModifiedTimeStamp.Ticks)
                    {
                        setPresentation(fileFullPath, "0", isBackup);
                        debugLog("INFO", "Last modify times do not match. " + newLastWriteTime.ToString() + " " + localLastModifiedTimeStamp.ToString());
                        return 0;
                    }
                }
                catch
                {
                    debugLog("ERROR", "Unable to compare last modified time for " + uploadTempPath + " and " + fileFullPath + ".");
                    // If the time comparison fails, the parent directory's presentation is set to
                    // "0" and the method returns 0.
                    setMirrorValue("PRESENTATION", System.IO.Path.GetDirectoryName(fileFullPath), "0");
                    return 0;
                }

                setLockedFile("", isBackup);
                return 0;
            }
            catch (Exception ex)
            {
                // Any exception not handled inside the main block clears the lock and returns
                // -999. The temp copy is not deleted on this path.
                debugLog("ERROR", "program error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
                setLockedFile("", isBackup);
                return -999;
            }
        }

    }
}
