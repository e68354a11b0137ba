/*
 * Downloads server files and folder listings into local folders and keeps the local mirror records
 * in step with them. downloadFile fetches one file into a temp file named by a per-file transfer
 * ID, so a broken download can resume from the temp file's length, then copies it to its target
 * and records the file ID, device, times and server head version. downloadFolder browses one
 * server folder, checks that the listing is complete, and passes the file and folder nodes first
 * to downloadFolder_Upload and then to downloadFolder_download. Every server response replaces
 * etagString, and each request after it sends the new value with tokenString. CheckPCFolder and
 * PCFolderNotExist look up or reset the backup folder ID held in PCFolderID and the registry.
 * GetRightFromPrivilege turns a privilege string into the rights that decide whether the upload
 * pass runs.
 */
using System;
using System.Linq;
using System.Xml;
using System.Web;
using Microsoft.Win32;
using System.Threading;
using Obsaza.Utility;
using System.IO;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace RalvoRio.Lorravel
{
    partial class BulkProcess
    {
        /// <summary>
        /// Returns true once the file has been copied to downloadPath, even if some mirror values
        /// could not be written. Returns false when there is no token, the path is too long, all
        /// download attempts fail, the temp size is wrong, the copy fails, or an unexpected
        /// exception occurs. fileSize must match the server size exactly, because it is the only
        /// test of a complete download.
        /// </summary>
        public bool downloadFile(string downloadPath, String stringID, Int64 modified_time, bool do_not_sync, String parentID, String machineName , Int64 fileSize, String strAttr , String server_created_time , String inUserId)
        {
            if (this.tokenString == "") { return false; }
            // Sends "system.new" as the scrip when no etag has been received yet, so the requests
            // below always carry a value.
            if (this.etagString == "") { this.etagString = "system.new"; }

            string rstr = "";
            string actionStr = "";


            #region "change mirror info"
            // Resume key for this server version of the file. For example, server_created_time
            // "500" and fileSize 2048 give "5002048". A changed size or creation time gives a new
            // key, so an old partial temp file is not reused.
            string OtherFolderKey = server_created_time + System.Convert.ToString(fileSize);
            string downloadFileID = getDownloadTransID(downloadPath, OtherFolderKey);
            string OffSetInfo = "";
            Int64 initFileSize = 0;
            string NowVersion = "";
            string ErrStr = "";
            // Sets the presentation state to "0" before any bytes arrive. Only a path-too-long
            // error stops the download here; any other error is logged and the download goes on.
            ErrStr = changePresentation(downloadPath, "0", false, true);


            if (ErrStr.Length > 0)
            {
                if (ErrStr.IndexOf("PathTooLongException") >= 0)
                {
                    debugLog("ERROR", "changePresentation change local mirror info fail! PathTooLongException !");
                    // Records the file in the problem list with code -30, the same code the later
                    // path-too-long branches use.
                    updateProblemFileList(downloadPath, "-30", 2);
                    return false;
                }
                else
                {
                    debugLog("INFO", "changePresentation change local mirror info fail!");
                }

            }


            // With no stored transfer ID, a fresh GUID is stored under the key so that a later
            // call can find the temp file and resume from it.
            if (downloadFileID == "")
            {
                downloadFileID = System.Guid.NewGuid().ToString();
                setDownloadTransID(downloadPath, OtherFolderKey, downloadFileID);
            }
            else
            {
                // Resume case: the partial temp file's length becomes both the starting size and
                // the "&of=" offset sent to the server. For example, 1024 bytes already on disk
                // give "&of=1024".
                if (System.IO.File.Exists(downloadTempPath + "\\" + downloadFileID))
                {
                    FileInfo unfinishDownload = new FileInfo(downloadTempPath + "\\" + downloadFileID);
                    initFileSize = unfinishDownload.Length;
                    OffSetInfo = "&of=" + System.Convert.ToString(unfinishDownload.Length);
                    unfinishDownload = null;
                }
                else
                {
                    // The stored ID points at a temp file that no longer exists, so the old ID is
                    // cleared and replaced with a new GUID, and the download starts from zero.
                    setDownloadTransID(downloadPath, OtherFolderKey, "");
                    downloadFileID = System.Guid.NewGuid().ToString();
                    setDownloadTransID(downloadPath, OtherFolderKey, downloadFileID);
                }
            }


            // Marks the file in the mirror as not to be synced. A failure here is only logged and
            // does not stop the download.
            if (do_not_sync)
            {
                rstr = "";
                rstr = setMirrorValue("FILE_NOTSYNC", downloadPath, "DO_NOT_SYNC_THIS_FILE");
                if (rstr.Length > 0)
                {
                    if (rstr.IndexOf("PathTooLongException") >= 0)
                    {
                        debugLog("INFO", "change local mirror FILE_NOTSYNC fail! PathTooLongException !");
                    }
                    else
                    {
                        debugLog("INFO", "change local mirror FILE_NOTSYNC fail!");
                    }

                }
            }
            #endregion

            XmlDocument myXmlPackageDoc = new XmlDocument();
            updateOnProcessingFileValue("OnProcessingDownloadFile", "FilePath", downloadPath);
            // The path test ignores case. Only files under the main sync folder publish their
            // direction, path and size as the current sync-folder item.
            if (downloadPath.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
            {
                updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Direction", "DOWNLOAD");
                updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FilePath", downloadPath);
                updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", "");
                updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FileSize", fileSize.ToString());
            }

            try
            {
                #region "restore download file"
                Boolean downloadSuccess = false;
                int retry_count = 0;
                // retry_count starts at 0 and the loop runs while it is at most 20, so there are
                // up to 21 attempts. A size mismatch retries at once. A negative result waits 3
                // seconds before the next attempt, unless backup or sync has been turned off, in
                // which case the method gives up immediately.
                while (!downloadSuccess && retry_count <= 20)
                {
                    Int64 recvFileSize = 0;

                    if (string.IsNullOrEmpty(inUserId))
                    {
                        recvFileSize = downloadFileFromWeb(SURL1.webRelayURL + "/webrelay/directdownload/" + this.tokenString + "/?fi=" + stringID + OffSetInfo, downloadTempPath + "\\" + downloadFileID, downloadPath, initFileSize);
                    }
                    else
                    {
                        recvFileSize = downloadFileFromWeb(SURL1.webRelayURL + "/webrelay/directdownload/" + this.tokenString + "/?fi=" + stringID + OffSetInfo, downloadTempPath + "\\" + downloadFileID, downloadPath, initFileSize);
                    }
                    if (recvFileSize >= 0)
                    {
                        // A non-negative result counts as success only when it equals the expected
                        // fileSize exactly. Any other size uses up one retry.
                        if (fileSize == recvFileSize)
                        {
                            downloadSuccess = true;
                        }
                        else
                        {
                            downloadSuccess = false;
                            retry_count++;
                        }
                    }
                    else
                    {
                        retry_count++;
                        // Stops at once if backup is disabled ("0") or sync is disabled ("1"), and
                        // clears the current-download info first so the status does not show a
                        // finished file as active.
                        if (getBackupEnable() == "0" || getDisableSync() == "1")
                        {
                            ClearMySyncFolderNowDownLoadFIleInfo(downloadPath);
                            return false;
                        }     
                        Thread.Sleep(3000);
                    }
                    if (!downloadSuccess)
                    {
                        debugLog("INFO", "downloadFile EC:" + retry_count + ",downloadFileFromWeb R:" + recvFileSize);
                    }

                }

                // Reached after 21 failed attempts. The transfer ID stays stored, so a later call
                // can resume from whatever the temp file holds.
                if (!downloadSuccess)
                {
                    debugLog("INFO", "downloadFile EC:20 ,Clear Dinfo and return");
                    ClearMySyncFolderNowDownLoadFIleInfo(downloadPath);
                    return false;
                }

                retry_count = 0;
                #endregion


                // Clears the in-progress download info once the bytes are complete, before the
                // copy to the target.
                ClearMySyncFolderNowDownLoadFIleInfo(downloadPath);

                if (!downloadSuccess)
                {
                    return false;
                }

                #region "sync time ?"


                FileInfo tempFileInfo = new FileInfo(downloadTempPath + "\\" + downloadFileID);
                long utcFileTime = 0;
                long utcFilTime2 = 0;
                int tmCount = (int)(DateTime.Now - DateTime.Now).TotalSeconds;
                // Converts modified_time, in seconds since unix_start_time, to DateTime ticks. One
                // second is 10,000,000 ticks, so modified_time 60 gives unix_start_time.Ticks +
                // 600,000,000.
                utcFileTime = (long)modified_time * 10000000L + unix_start_time.Ticks;
                // Builds the time actually applied to the file, using modified_time minus tmCount
                // seconds.
                utcFilTime2 = (long)(modified_time - tmCount) * 10000000L + unix_start_time.Ticks;

                DateTime tagetTime = new DateTime(utcFileTime);
                DateTime CreateTime = new DateTime(utcFilTime2);

                // A modified_time of 0 leaves the temp file's times as they are. The mirror's
                // FILE_MODIFIEDTIME is then taken from the target file further down.
                if (modified_time != 0)
                {
                    tempFileInfo.CreationTimeUtc = CreateTime;
                    tempFileInfo.LastAccessTimeUtc = CreateTime;
                    tempFileInfo.LastWriteTimeUtc = CreateTime;
                }
                tempFileInfo = null;
                debugLog("INFO", "download temp file ok!:" + downloadPath);
                #endregion

                #region "add to EECP display list"
                // Adds an entry "name|time|machine|base64 path" to the recent list of the first
                // root that matches, tested in this order: main sync folder, collaboration folder,
                // team folder, business folder. Only main sync folder downloads raise
                // scanMainSyncDownloadFileCount.
                if (downloadPath.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                {

                    updateRecentSyncFileList(System.IO.Path.GetFileName(downloadPath) + "|" + DateTime.Now + "|" + machineName + "|" + SimpleBase64.Encode(downloadPath));
                    scanMainSyncDownloadFileCount++;

                }
                else if (downloadPath.ToLower().StartsWith(mainLocalCollaborationPath().ToLower()))
                {
                    updateRecentCollaborationFileList(
                        System.IO.Path.GetFileName(downloadPath) + "|" +
                        DateTime.Now + "|" +
                        machineName + "|" +
                        SimpleBase64.Encode(downloadPath));

                }
                else if (downloadPath.ToLower().StartsWith(mainLocalTeamFolderPath().ToLower()))
                {
                    updateRecentTeamFileList(
                        System.IO.Path.GetFileName(downloadPath) + "|" +
                        DateTime.Now + "|" +
                        machineName + "|" +
                        SimpleBase64.Encode(downloadPath));
                }
                else if (downloadPath.ToLower().StartsWith(mainLocalBusinessFolderPath().ToLower()))
                {
                    updateRecentBusinessFileList(
                        System.IO.Path.GetFileName(downloadPath) + "|" +
                        DateTime.Now + "|" +
                        machineName + "|" +
                        SimpleBase64.Encode(downloadPath));
                }
                else
                {

                    // Paths outside those roots are compared with the special folders. Only an
                    // IE_FAVORITES match adds an entry, to the bookmark list, and it stops at the
                    // first such match.
                    for (int i = 0; i < specialFolderListCount; i++)
                    {
                        if (downloadPath.ToLower().StartsWith(specialFolderLocalPathList[i].ToLower()))
                        {
                            if (specialFolderDisplayList[i] == "IE_FAVORITES")
                            {
                                updateRecentSyncBookmarkList(specialFolderDisplayList[i] + "|" + DateTime.Now + "|" + machineName);
                                break;
                            }
                        }
                    }

                }
                #endregion


                // indicate download finish
                try
                {
                    // compare file size
                    if (System.IO.File.Exists(downloadTempPath + "\\" + downloadFileID))
                    {
                        // Checks the size a second time just before the copy. A mismatch returns
                        // false and keeps the temp file and transfer ID. Errors while checking are
                        // ignored and the copy goes ahead.
                        FileInfo myFileInfo = new FileInfo(downloadTempPath + "\\" + downloadFileID);
                        if (myFileInfo.Length != fileSize)
                        {
                            debugLog("ERROR", "download temp file size error:" + downloadPath);
                            return false;
                        }
                    }
                }
                catch { }



                // copy to target path

                string thePathFolder = "";
                // downloadFile_now names the file being written to its target. Every exit after
                // this point resets it to "".
                downloadFile_now = downloadPath;

                try
                {
                    try
                    {
                        // Creates the parent folder when it is missing. If that fails, the error
                        // is only logged and File.Copy below reports the real failure.
                        thePathFolder = Directory.GetParent(downloadPath).FullName;
                        System.IO.Directory.CreateDirectory(thePathFolder);
                    }
                    catch (Exception e)
                    {
                        debugLog("ERROR", "copy temp file to path create Parent error fail!:" + downloadPath + e.Message);
                    }
                    // Overwrites any existing file at downloadPath. The temp file stays in place
                    // until the copy has succeeded.
                    System.IO.File.Copy(downloadTempPath + "\\" + downloadFileID, downloadPath, true);


                }
                catch (System.IO.PathTooLongException e)
                {
                    // A path-too-long copy failure also logs whether the parent folder exists, and
                    // puts the file in the problem list with -30.
                    debugLog("ERROR", "copy temp file to path fail parent folder:" + Directory.Exists(thePathFolder) + " " + thePathFolder);
                    debugLog("ERROR", "copy temp file to path fail!:" + downloadPath + e.Message);
                    updateProblemFileList(downloadPath, "-30", 2);
                    downloadFile_now = "";
                    return false;
                }
                catch (Exception e)
                {
                    debugLog("INFO", "copy temp file to path fail!:" + downloadPath + e.Message);
                    downloadFile_now = "";
                    return false;
                }

                debugLog("INFO", "copy temp file to path ok!:" + downloadPath);
                try
                {
                    // The temp file is deleted only after a successful copy. A failed delete is
                    // ignored, and the transfer ID is still cleared later if the mirror writes
                    // succeed.
                    System.IO.File.Delete(downloadTempPath + "\\" + downloadFileID);
                }
                catch { }


                // setAttribute

                try
                {

                    // Setting Hidden replaces all existing attributes with Hidden alone. ReadOnly
                    // is then added with OR, so "hidden,readonly" ends with both. A null strAttr
                    // throws here and is only logged.
                    if (strAttr.IndexOf("hidden") != -1)
                        System.IO.File.SetAttributes(downloadPath, System.IO.FileAttributes.Hidden);
                    if (strAttr.IndexOf("readonly") != -1)
                        System.IO.File.SetAttributes(downloadPath, System.IO.File.GetAttributes(downloadPath) | System.IO.FileAttributes.ReadOnly);
                }
                catch (Exception e)
                {
                    debugLog("Error", "SetAttributes Error:" + e.Message);
                }

                // NETWORK_ERROR means the attribute lookup failed upstream. The file is kept and
                // only the error is logged.
                if (strAttr == "NETWORK_ERROR")
                    debugLog("Error", "getFileAttr() in downloadFile(): Network Error.");



                // change mirror info

                String errStr1 = "";
                String errStr2 = "";
                String errStr3 = "";
                String errStr4 = "";
                String errStr5 = "";
                String errStr6 = "";

                // Each setMirrorValue returns "" on success or an error text. Together the texts
                // decide whether the transfer ID is cleared below.
                errStr1 = setMirrorValue("FILE_ID", downloadPath, stringID);
                errStr2 = setMirrorValue("FILE_DEVICE", downloadPath, machineName);
                errStr3 = setMirrorValue("FILE_LASTPROCESSINGTIME", downloadPath, System.Convert.ToString(System.DateTime.Now));
                debugLog("INFO", "prepare to change presentation");

                if (modified_time != 0)
                    errStr4 = setMirrorValue("FILE_MODIFIEDTIME", downloadPath, System.Convert.ToString(modified_time));
                else
                {
                    // With no server time, FILE_MODIFIEDTIME gets the target file's last write
                    // time as whole seconds since unix_start_time.
                    FileInfo fi_t = new FileInfo(downloadPath);
                    errStr5 = setMirrorValue("FILE_MODIFIEDTIME", downloadPath, System.Convert.ToString(System.Convert.ToUInt64((fi_t.LastWriteTimeUtc - unix_start_time).TotalSeconds)));
                    fi_t = null;
                }


                #region "download success , update mirror file and file snap"
                String strXMLResult = "";
                String Resultstr = "";

                int gethvcount = 0;

                // Asks for the head version up to 3 times. A missing stringID skips the loop by
                // setting the counter to 3. The loop also stops at the first non-empty
                // headversion.
                while (NowVersion == "" && gethvcount < 3)
                {
                    if (string.IsNullOrEmpty(stringID))
                    {
                        NowVersion = "";
                        gethvcount = 3;
                    }
                    else
                    {
                        gethvcount++;
                        // Uses the caller's own userID when inUserId is empty or equal to it, and
                        // otherwise asks as inUserId.
                        if (string.IsNullOrEmpty(inUserId) || userID == inUserId)
                        {
                            strXMLResult = "<getentryinfo><token>" + this.tokenString + "</token><scrip>" + this.etagString + "</scrip><entryid>" + stringID + "</entryid><isfolder>0</isfolder><userid>" + this.userID + "</userid></getentryinfo>";
                        }
                        else
                        {
                            strXMLResult = "<getentryinfo><token>" + this.tokenString + "</token><scrip>" + this.etagString + "</scrip><entryid>" + stringID + "</entryid><isfolder>0</isfolder><userid>" + inUserId + "</userid></getentryinfo>";
                        }

                        Resultstr = postData(SURL1.infoRelayURL + "/fsentry/getentryinfo/", strXMLResult, false);

                        try
                        {
                            // On status 0, headversion and the refreshed scrip are read from the
                            // first getentryinfo node. On status 245 the code logs "No right to
                            // read". A parse failure is logged, and that attempt counts as used.
                            if (Resultstr.IndexOf("<status>0</status>") != -1)
                            {
                                myXmlPackageDoc.LoadXml(Resultstr);
                                XmlNodeList rootNodeList1 = myXmlPackageDoc.SelectNodes("getentryinfo");
                                NowVersion = rootNodeList1.Item(0).SelectNodes("headversion").Item(0).InnerText;
                                etagString = rootNodeList1.Item(0).SelectNodes("scrip").Item(0).InnerText;
                            }
                            else if (Resultstr.IndexOf("<status>245</status>") != -1)
                            {
                                debugLog("ERROR", "downloadFile: getentryinfo for headversion err. No right to read");
                            }
                            else
                            {
                                debugLog("ERROR", "downloadFile: getentryinfo for headversion err." + Resultstr);
                            }
                        }
                        catch (Exception e1)
                        {
                            debugLog("ERROR", "downloadFile: getentryinfo for headversion err." + e1.Message);
                        }
                    }
                }


                // The presentation state is set to "1" only when a head version was obtained.
                // Otherwise it stays "0" from the start of the method.
                if (NowVersion != "")
                {

                    errStr6 = setMirrorValue("FILE_HEADVERSION", downloadPath, NowVersion);
                    changePresentation(downloadPath, "1", false, true);


                }







                // Clears the resume ID and records path + modified_time as the last download only
                // when every mirror write returned "". A failed write keeps the ID.
                if (errStr1 == "" && errStr2 == "" && errStr3 == "" && errStr4 == "" && errStr5 == "" && errStr6 == "")
                {
                    debugLog("INFO", "change local mirror info ok!");
                    setDownloadTransID(downloadPath, OtherFolderKey, "");
                    setLastDownloadFile(downloadPath + System.Convert.ToString(modified_time));
                }
                else
                {
                    if (errStr1.IndexOf("PathTooLongException") + errStr2.IndexOf("PathTooLongException") + errStr3.IndexOf("PathTooLongException") + errStr4.IndexOf("PathTooLongException") + errStr5.IndexOf("PathTooLongException") >= 0)
                    {
                        debugLog("INFO", "change local mirror info fail! PathTooLongException !");
                        updateProblemFileList(downloadPath, "-30", 2);
                    }
                    else
                    {
                        debugLog("INFO", "change local mirror info fail!");
                    }

                }

                #endregion

                downloadFile_now = "";

                // Adds a history entry for the download. A true result is returned even if the
                // mirror update above logged a failure.
                addHistory("download:" + downloadPath , "OK" , false);
                return true;
            }
            catch (Exception e)
            {
                debugLog("ERROR", "downloadFile: Unexpected Error." + e.Message);
                // On an unexpected error this also resets dropTriggerProcess, which the other
                // exits leave unchanged.
                dropTriggerProcess = false;
                downloadFile_now = "";
                return false;
            }


        }

        /// <summary>
        /// Looks for BackupFolderName under parent -3 and stores the folder's ID in PCFolderID when
        /// the match is a system.folder. Returns false only when a valid response names a different
        /// type. Login errors, status 999, other statuses and bad XML all return true, so they are
        /// handled on the next loop.
        /// </summary>
        private Boolean CheckPCFolder()
        {
            debugLog("INFO", "CheckPCFolder(). PCFolderID = " + PCFolderID + " BackupFolderName = " + BackupFolderName);

            XmlDocument myXmlPackageDoc = new XmlDocument();
            // The folder name is sent Base64 encoded in the find element.
            String headPackage = "<propfind><token>" + this.tokenString + "</token><scrip>" + this.etagString + "</scrip><userid>" + this.userID + "</userid><parent>-3</parent>"
                       + "<find>" + SimpleBase64.Encode(BackupFolderName) + "</find>"
                       + "<type>system.folder</type></propfind>";

            String myscreen = postData(SURL1.infoRelayURL + "/find/propfind/", headPackage, true);


            if (myscreen.IndexOf("<status>2</status>") != -1)
            {
                // On status 2 the token is cleared, so the next pass has to log in again.
                CallApiStatus2OP();
                debugLog("Error", "getCurrentFolderID: Invalid username / password.");
                setToken("");//didn't well handle, re-login will automatically solve problem.

                myXmlPackageDoc = null;
                return true;
            }
            else if (myscreen.IndexOf("<status>20</status>") != -1)
            {
                debugLog("Error", "getCurrentFolderID: status 20");
                CallApiStatusNeedResetPwd();
                return true;
            }

            else if (myscreen.IndexOf("<status>999</status>") != -1)
            {
                debugLog("Error", "Unknow status on network. Will be handled again in next loop.");
                myXmlPackageDoc = null;
                return true;
            }
            else if (myscreen.IndexOf("<status>0</status>") == -1)
            {
                debugLog("Error", "getCurrentFolderID: Unexcepted result.");
                myXmlPackageDoc = null;
                return true;
            }
            else
            {
                XmlNodeList rootNodeList;
                String type;
                try
                {
                    myXmlPackageDoc.LoadXml(myscreen);
                    rootNodeList = myXmlPackageDoc.SelectNodes("propfind");
                    // Saves the refreshed scrip before the type check, so later requests use it
                    // even when false is returned.
                    etagString = rootNodeList.Item(0).SelectNodes("scrip").Item(0).InnerText;
                    type = rootNodeList.Item(0).SelectNodes("type").Item(0).InnerText;
                    String serverTime = System.Convert.ToString(System.Convert.ToUInt64((System.DateTime.UtcNow - this.unix_start_time).TotalSeconds));
                }
                catch
                {
                    debugLog("Error", "getCurrentFolderID: Invalid XML.");
                    myXmlPackageDoc = null;
                    return true;
                }

                if (type == "system.folder")
                {

                    // A missing id node throws here, and because this line is outside the try that
                    // exception reaches the caller.
                    PCFolderID = rootNodeList.Item(0).SelectNodes("id").Item(0).InnerText;
                    return true;
                }
                else
                    return false;
            }
        }

        /// <summary>
        /// Resets the stored backup folder state and ends the application. A PCFolderID of -10000
        /// marks the state as already reset, so a repeated call only logs and returns.
        /// </summary>
        private void PCFolderNotExist()
        {
            if (PCFolderID == "-10000")
            {
                debugLog("INFO", "PCFolder not initialized.");
                return;
            }


            try
            {
                // Writes PC218 = 1 and removes the sync and Stat subkeys. Each delete has its own
                // try so that a missing key does not stop the rest.
                RegistryKey regKeyX = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                regKeyX.SetValue("PC218", "1");
                try { regKeyX.DeleteSubKey("sync"); }
                catch { debugLog("ERROR", "Delete Subkey Failed."); }

                try { regKeyX.DeleteSubKeyTree("Stat"); }
                catch { debugLog("ERROR", "Delete SubKeyTree Failed."); }

                regKeyX.Close();
                regKeyX = null;

                // Stores NOT_EXIST under this user's BackupSetting key and sets DBNeedReload to 0.
                // PCFolderID becomes -10000, which sends any later call down the early return.
                regKeyX = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + this.userID + "\\BackupSetting"));
                regKeyX.SetValue("PCFolderID", "NOT_EXIST");
                regKeyX.SetValue("DBNeedReload", "0");
                PCFolderID = "-10000";
                lasterror = "NOT_EXIST";
                regKeyX.Close();
                regKeyX = null;


            }
            catch
            {
                debugLog("ERROR", "Unexpetced registry error. 218 returned from server.");
            }

            try
            {
                // Deletes the top-level files of trunkFolderPath only. Subfolders are left alone,
                // and any failure is only logged.
                string[] filelist = Directory.GetFiles(trunkFolderPath, "*.*");
                foreach (string file in filelist)
                    File.Delete(file);
            }
            catch
            {
                debugLog("ERROR", "Fail to remove UNIQUE files. 218 returned from server.");
            }
            debugLog("Error", "PCFolderNotExist End App");
            // Application.Exit runs whether or not the registry and file cleanup succeeded.
            Application.Exit();
        }

        /// <summary>
        /// Starts from PrivilegeRight(true) and changes it only when the privilege has at least two
        /// characters and belongs to another user, compared without case. Each of the first two hex
        /// digits becomes 4 bits, and a 0 bit clears a right. For example, "A3": A is 1010, which
        /// clears CanRead and CanDelete; 3 is 0011, which clears CanCreateT and CanReadT.
        /// </summary>
        private PrivilegeRight GetRightFromPrivilege(string inPrivilege, string inUserId)
        {
            PrivilegeRight PR = new PrivilegeRight(true);
         
            if (inPrivilege.Length > 1)
            {
                try
                {
                    if (inUserId.ToLower() != userID.ToLower())
                    {
                        // Converts one hex digit to binary and pads it to 4 characters, so "3"
                        // becomes "11" and then "0011". The first character maps to Create and the
                        // last to Delete.
                        string ss = Convert.ToString(Convert.ToInt64(inPrivilege.Substring(0, 1).ToUpper(), 16), 2);
                        while (ss.Length < 4) { ss = "0" + ss; }
                        if (ss.Substring(0, 1) == "0") PR.CanCreate = false;
                        if (ss.Substring(1, 1) == "0") PR.CanRead = false;
                        if (ss.Substring(2, 1) == "0") PR.CanWrite = false;
                        if (ss.Substring(3, 1) == "0") PR.CanDelete = false;

                        ss = Convert.ToString(Convert.ToInt64(inPrivilege.Substring(1, 1).ToUpper(), 16), 2);
                        while (ss.Length < 4) { ss = "0" + ss; }
                        if (ss.Substring(0, 1) == "0") PR.CanCreateT = false;
                        if (ss.Substring(1, 1) == "0") PR.CanReadT = false;
                        if (ss.Substring(2, 1) == "0") PR.CanWriteT = false;
                        if (ss.Substring(3, 1) == "0") PR.CanDeleteT = false;
                    }
                }
                catch (Exception e1)
                {
                    debugLog("INFO", "GetRightFromPrivilege error in inPrivilege:" + inPrivilege + " Err:" + e1.Message);

                }


            }
            return PR;
        }


        /// <summary>
        /// Returns "0" on success and a descriptive string on any failure. A drop-sync flag or an
        /// empty token returns "", which is also not "0". The upload pass runs only with create,
        /// write or delete rights, and the download pass is skipped for BIGPACKER paths.
        /// </summary>
        public string downloadFolder(string downloadPath, String stringID, string inUserId, string inPrivilege, Int64 FileSizeLimit, String FileExtLimit, bool FromSpecialFolder)
        {


            string res = "";
            PrivilegeRight PR = GetRightFromPrivilege(inPrivilege,inUserId);


            if (dropSyncFromServer) { if (ShowAllLog) debugLog("INFO", "downloadFolder dropSyncFromServer");return ""; };
            if (this.tokenString == "") { if (ShowAllLog) debugLog("INFO", "downloadFolder tokenString null"); return ""; }
            if (ShowAllLog) debugLog("INFO", "downloadFolder start!");

            if (this.etagString == "") { this.etagString = "system.new"; }

            XmlDocument myXmlPackageDoc = new XmlDocument();


            try
            {
                if (getDisableSync() == "1")
                {
                    return "DisableSync = 1"; 
                }

                String headPackage = "";
                String result;
                // Special folders always go to the browsefolder endpoint with showprivilege 1.
                // Other folders go to folder/browse for the caller's own ID and to browsefolder
                // for another user's ID.
                if (FromSpecialFolder)
                {
                    if (string.IsNullOrEmpty(inUserId))
                        headPackage = "<browse><token>" + this.tokenString + "</token><scrip>" + this.etagString + "</scrip><userid>" + userID + "</userid>"
                            + "<folderid>" + stringID + "</folderid>"
                            + "<language>" + this.userLanguage + "</language>"
                             + "<showprivilege>1</showprivilege>" +
                            "</browse>";
                    else 
                        headPackage = "<browse><token>" + this.tokenString + "</token><scrip>" + this.etagString + "</scrip><userid>" + inUserId + "</userid>"
                            + "<folderid>" + stringID + "</folderid>"
                            + "<language>" + this.userLanguage + "</language>"
                             + "<showprivilege>1</showprivilege>" +
                            "</browse>";

                    result = postData(SURL1.infoRelayURL + "/inforelay/browsefolder/", headPackage, false);
                }
                else
                {
                    if (string.IsNullOrEmpty(inUserId))
                        headPackage = "<browse><token>" + this.tokenString + "</token><scrip>" + this.etagString + "</scrip><userid>" + userID + "</userid>"
                            + "<folderid>" + stringID + "</folderid>"
                            + "<language>" + this.userLanguage + "</language>" +
                            "</browse>";
                    else
                        headPackage = "<browse><token>" + this.tokenString + "</token><scrip>" + this.etagString + "</scrip><userid>" + inUserId + "</userid>"
                            + "<folderid>" + stringID + "</folderid>"
                            + "<language>" + this.userLanguage + "</language>" +
                            "</browse>";

                    if (string.IsNullOrEmpty(inUserId))                     
                        result = postData(SURL1.infoRelayURL + "/folder/browse/", headPackage, false);
                    else
                    {
                        if (inUserId == userID)
                            result = postData(SURL1.infoRelayURL + "/folder/browse/", headPackage, false);
                        else 
                            result = postData(SURL1.infoRelayURL + "/inforelay/browsefolder/", headPackage, false); 
                    }
                }

                // A non-zero status is retried once with the same request. Status 245, on either
                // attempt, first passes downloadPath and strNotExist to
                // ChangeNotExistCollaboration.
                if (result.IndexOf("<status>0</status>") == -1)
                {
                    if (result.IndexOf("<status>245</status>") >= 0)
                    {
                        ChangeNotExistCollaboration(downloadPath, strNotExist);
                    }
                    try {
                        if (FromSpecialFolder)
                        {
                            if (string.IsNullOrEmpty(inUserId))
                                headPackage = "<browse><token>" + this.tokenString + "</token><scrip>" + this.etagString + "</scrip><userid>" + userID + "</userid>"
                                    + "<folderid>" + stringID + "</folderid>"
                                    + "<language>" + this.userLanguage + "</language>"
                                     + "<showprivilege>1</showprivilege>" +
                                    "</browse>";
                            else
                                headPackage = "<browse><token>" + this.tokenString + "</token><scrip>" + this.etagString + "</scrip><userid>" + inUserId + "</userid>"
                                    + "<folderid>" + stringID + "</folderid>"
                                    + "<language>" + this.userLanguage + "</language>"
                                     + "<showprivilege>1</showprivilege>" +
                                    "</browse>";

                            result = postData(SURL1.infoRelayURL + "/inforelay/browsefolder/", headPackage, false); 
                        }
                        else
                        {
                            if (string.IsNullOrEmpty(inUserId))
                                headPackage = "<browse><token>" + this.tokenString + "</token><scrip>" + this.etagString + "</scrip><userid>" + userID + "</userid>"
                                    + "<folderid>" + stringID + "</folderid>"
                                    + "<language>" + this.userLanguage + "</language>" +
                                    "</browse>";
                            else
                                headPackage = "<browse><token>" + this.tokenString + "</token><scrip>" + this.etagString + "</scrip><userid>" + inUserId + "</userid>"
                                    + "<folderid>" + stringID + "</folderid>"
                                    + "<language>" + this.userLanguage + "</language>" +
                                    "</browse>";

                            if (string.IsNullOrEmpty(inUserId))
                                result = postData(SURL1.infoRelayURL + "/folder/browse/", headPackage, false);
                            else
                            {
                                if (inUserId == userID)
                                    result = postData(SURL1.infoRelayURL + "/folder/browse/", headPackage, false); 
                            else 
                                    result = postData(SURL1.infoRelayURL + "/inforelay/browsefolder/", headPackage, false); 
                            }
                        }
                        if (result.IndexOf("<status>0</status>") == -1)
                        {
                            if (result.IndexOf("<status>245</status>") >= 0)
                            {
                                ChangeNotExistCollaboration(downloadPath, strNotExist);
                            }
                            return "browse return status not 0";
                        }
                    }
                    catch {
                        return "browse return status not 0"; 
                    }
                }
                   

                if (ShowAllLog) debugLog("INFO", "downloadFolder responseXML:" + result);

                XmlNodeList fileNodes, totalCountNodes, folderNodes, pageNodes;
                int totalCount;

                try
                {
                    myXmlPackageDoc.LoadXml(result);
                    XmlNodeList rootNodeList = myXmlPackageDoc.SelectNodes("browse");
                    // Only the document variable is released. The node lists read below are still
                    // reached through rootNodeList.
                    myXmlPackageDoc = null;
                    etagString = rootNodeList.Item(0).SelectNodes("scrip").Item(0).InnerText;

                    pageNodes = rootNodeList.Item(0).SelectNodes("page");
                    totalCount = Convert.ToInt32(pageNodes.Item(0).SelectNodes("totalcount").Item(0).InnerText);
                    fileNodes = rootNodeList.Item(0).SelectNodes("file");
                    folderNodes = rootNodeList.Item(0).SelectNodes("folder");


                    // The listing must be complete on one page. For example, a totalcount of 5
                    // with 3 file and 1 folder nodes returns an error, and neither pass runs.
                    if (!(fileNodes.Count + folderNodes.Count == totalCount)) { return "file folder count != totalCount"; }

                    
                }

                catch (Exception e)
                {
                    debugLog("ERROR", "downloadFolder: browse Error." + e.Message);
                    if (ShowAllLog) debugLog("INFO", "downloadFolder browse XML:" + result);
                    return "response XML Err";
                }

                String subResult = "";




                // Without create, write or delete rights the upload pass is skipped and counted as
                // successful ("0").
                if (PR.CanCreate || PR.CanDelete || PR.CanWrite)
                {
                    if (ShowAllLog) debugLog("INFO", "downloadFolder downloadFolder_Upload.");
                    // Both node lists are passed by reference, so the download pass below gets the
                    // lists that the upload pass leaves.
                    subResult = downloadFolder_Upload(downloadPath, inUserId, ref fileNodes, ref folderNodes);
                }
                else
                {
                    subResult = "0";
                }

                if (subResult != "0")
                {
                    fileNodes = null;
                    folderNodes = null;
                    debugLog("ERROR", "downloadFolder: Upload Error.");
                    return "downloadFolder Upload Error";
                }

                string res2 = "";


                try
                {
                    // Folders under the BIGPACKER special folder return "0" without downloading
                    // their contents.
                    if (!isBigPackerPath(downloadPath))
                    {

                        res2 = downloadFolder_download(downloadPath, stringID, inUserId, ref fileNodes, ref folderNodes, inPrivilege, FileSizeLimit, FileExtLimit);

                        if (res2 != "0")
                        {
                            fileNodes = null;
                            folderNodes = null;

                            debugLog("ERROR", "downloadFolder:" + downloadPath + " download Error.:" + res2);
                            return "downloadFolder download Error:" + res2;
                        }


                        // Asks for the local folder view to refresh only after the download pass
                        // has returned "0".
                        refreshExplore(downloadPath);

                        fileNodes = null;
                        folderNodes = null;
                        return "0";
                    }
                    else
                    {
                        return "0";
                    }

                }
                catch (Exception e)
                {
                    fileNodes = null;
                    folderNodes = null;
                    debugLog("ERROR", "downloadFolder: Unexpected Error." + e.Message);
                    return "downloadFolder Unexpected Error";
                }

            }
            catch (Exception e)
            {
                debugLog("ERROR", "downloadFolder: Unexpected Error 1." + e.Message);
                return "downloadFolder Unexpected Error1";
            }
        }


        /// <summary>
        /// Same as the full overload with FromSpecialFolder false, so the non-special browse
        /// endpoints are used.
        /// </summary>
        public string downloadFolder(string downloadPath, String stringID,string inUserId,string inPrivilege,Int64 FileSizeLimit,String FileExtLimit)
        {
            string res = "";
            res = downloadFolder(downloadPath, stringID, inUserId, inPrivilege, FileSizeLimit, FileExtLimit , false);

            return res;
        }

        /// <summary>
        /// True when downloadPath, compared without case, starts with the local path of the first
        /// BIGPACKER entry in the special folder list. The loop stops at that first entry whether
        /// or not it matches, and an error on any single entry is skipped.
        /// </summary>
        public bool isBigPackerPath( string downloadPath )
        {
            bool res = false;

            try
            {

                for (int i = 0; i < specialFolderListCount; i++)
                {
                    try
                    {
                        if (specialFolderDisplayList[i] == "BIGPACKER")
                        {
                            if (downloadPath.ToLower().StartsWith(specialFolderLocalPathList[i].ToLower()))
                            {
                                res = true;
                            }
                            break;
                        }
                    }
                    catch { }

                }



            }
            catch (Exception e1)
            {
                debugLog("ERROR", "isBigPackerPath: Unexpected Error." + e1.Message);
            }
            return res;


        }

        /// <summary>
        /// Runs the file move and then the folder move. The folder move runs even when the file
        /// move fails. "0" means both returned "0". Any other result holds the failing text under
        /// the "File:" and "Folder:" labels, which downloadFolder treats as an upload error.
        /// </summary>
        public string downloadFolder_Upload(string downloadPath, string inUserId,ref XmlNodeList fileNodes, ref XmlNodeList folderNodes)
        {
            string res = "0";
            string rstrFile = "";
            string rstrFolder = "";
            rstrFile = downloadFolder_MoveFile(downloadPath, ref fileNodes,inUserId);
            if (rstrFile != "0")
            {

                if (ShowAllLog) debugLog("INFO", "downloadFolder_Upload downloadPath:" + downloadPath + ",MoveFile rstr:" + rstrFile);
                res = "File:" + rstrFile;


            }
            rstrFolder = downloadFolder_MoveFolder(downloadPath, ref folderNodes,inUserId);
            if (rstrFolder != "0")
            {

                if (ShowAllLog) debugLog("INFO", "downloadFolder_Upload downloadPath" + downloadPath + ",MoveFolder rstr:" + rstrFolder);

                if (res.Length > 0)
                    res = res + ",Folder:" + rstrFolder;
                else
                    res = "Folder:" + rstrFolder;

            }

            return res;
        }

        
    }
}
