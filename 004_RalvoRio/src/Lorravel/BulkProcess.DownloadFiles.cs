/*
 * Pulls the files listed in server XML replies into a local folder and keeps a per-path key-value
 * mirror of sync state up to date, reading it with getMirrorValue and writing it with
 * setMirrorValue. downloadFolder_download runs the file pass and then the folder pass, and marks
 * the folder as synced only when both return "0". The file pass walks each file node and filters
 * it by contributor rights, name, size and extension. It then picks a server timestamp and either
 * downloads the file, skips it, deletes the server copy, or clears mirror state so the local copy
 * can be uploaded later. The helpers clear or set mirror keys and log PathTooLongException
 * failures to the problem file list with code -30.
 */
using System;
using System.IO;
using log4net;
using Obsaza.Utility;
using System.Xml;
using System.Windows.Forms;
using System.Net.NetworkInformation;
using System.Diagnostics;

namespace RalvoRio.Lorravel
{
    partial class BulkProcess
    {
        /// <summary>
        /// Syncs one server folder into downloadPath in two passes: first the file nodes, then the
        /// subfolder nodes, both with the same user, privilege and limits. It returns "0" when both
        /// passes return "0". Otherwise it returns a summary of the failing passes. For example, a
        /// file pass returning "DFi Error" and a successful folder pass give "File:DFi Error". If
        /// both fail, the two parts are joined as "File:...,Folder:...".
        /// </summary>
        public string downloadFolder_download(string downloadPath, string stringID, string inUserId, ref XmlNodeList fileNodes, ref XmlNodeList folderNodes, string inPrivilege, long FileSizeLimit, string FileExtLimit)
        {
            string rstr = "";
            string rstr1 = "";
            string rtnstr = "";
            
            // The file pass runs before the folder pass, so files directly in this folder are
            // handled before any subfolder is walked. A file-pass failure does not stop the folder
            // pass.
            rstr = downloadFolder_downloadFile(downloadPath, stringID, inUserId, ref fileNodes, inPrivilege, FileSizeLimit, FileExtLimit);
            // Any return other than the exact string "0" counts as a failure, including the "DFi
            // Pass ..." strings returned when sync is disabled.
            if (!rstr.Equals("0"))
            {
                if (ShowAllLog) debugLog("INFO", "downloadFolder_download downloadPath" + downloadPath + ",downloadFile rstr:" + rstr);
                rtnstr = "File:" + rstr;
            }

            // The folder pass runs even if the file pass failed, so subfolders can still be synced
            // when a single file could not be downloaded.
            rstr1 = downloadFolder_downloadFolder(downloadPath, stringID, inUserId, ref folderNodes, inPrivilege, FileSizeLimit, FileExtLimit);
            if (!rstr1.Equals("0"))
            {
                if (ShowAllLog) debugLog("INFO", "downloadFolder_download downloadPath" + downloadPath + ",downloadFolder rstr:" + rstr1);
                // The comma separator appears only when the file pass also failed, so a
                // folder-only failure has no leading comma.
                if (rtnstr.Length > 0) rtnstr = rtnstr + ",Folder:" + rstr1; else rtnstr = "Folder:" + rstr1;
            }

            // The empty true branch leaves rtnstr as the failure summary built above. Only the
            // else branch writes mirror state.
            if ((!rstr1.Equals("0")) ||
                (!rstr.Equals("0"))
                )
            {
            }
            else
            {
                // Only after both passes succeed does the mirror record this folder's server id
                // and mark it as present locally. A partly failed folder therefore keeps its
                // previous mirror values and is retried on a later run. The returned strings are
                // not used here.
                string strID1 = setMirrorValue("FOLDER_ID", downloadPath, stringID);
                string strID2 = setMirrorValue("PRESENTATION", downloadPath, "1");

                // "0" is the success value that callers compare against, the same convention the
                // two passes use.
                rtnstr = "0";
            }
            
            return rtnstr;
        }

        /// <summary>
        /// Clears the mirrored server modified time of one file so that a later comparison no
        /// longer sees a matching timestamp for it. The caller uses this when the server copy is
        /// older than the one recorded in the mirror. The only failure acted on is a path too long
        /// for the mirror store. That path is logged and added to the problem list with code -30
        /// and severity argument 2, the same pair used elsewhere in this class.
        /// </summary>
        private void ClearLocalMirrorInfoForWaitUpload(String fileFullPath)
        {
            string rstr1 = "";

            // The return value of setMirrorValue is read as an error text: empty means the write
            // succeeded, and anything else is searched for the exception name.
            rstr1 = setMirrorValue("FILE_MODIFIEDTIME", fileFullPath, "");

            // An empty reply means the key was cleared without error, so nothing further is done.
            if (string.IsNullOrEmpty(rstr1))
            {
                return;
            }
            else if (rstr1.IndexOf("PathTooLongException") >= 0)
            {
                // The path is reported so the user can see which file failed to sync. Any other
                // non-empty reply without PathTooLongException is silently ignored.
                debugLog("ERROR", "downloadFile Error! PathTooLongException !" + fileFullPath);
                updateProblemFileList(fileFullPath, "-30", 2);
            }          

            return;
        }

        /// <summary>
        /// Walks up the folder tree from ChildPath and writes PRESENTATION into each ancestor's
        /// mirror entry. It stops at the first ancestor whose current PRESENTATION value is empty.
        /// For example, with C:\A\B\f.txt, where C:\A\B and C:\A have values but C:\ does not, both
        /// C:\A\B and C:\A are updated and the walk stops at C:\.
        /// </summary>
        private void SetAllParentPRESENTATION(string ChildPath, string PRESENTATION)
        {
            string rstr1 = "";
            // FSIO_GetFItemParentFolderPath gives the path one level up. Each recursive call
            // starts from that parent, so the path shortens by one level per call.
            string tempString = FSIO_GetFItemParentFolderPath(ChildPath);

            rstr1 = getMirrorValue("PRESENTATION", tempString);

            // An empty mirror value marks the top of the tracked tree, and this check is what ends
            // the recursion. An ancestor with no mirror entry stops the walk even if entries exist
            // above it.
            if (string.IsNullOrEmpty(rstr1))
            {
                return;
            }
            
            // The value is set before recursing, so the nearer ancestors are updated first.
            setMirrorValue("PRESENTATION", tempString, PRESENTATION);
            SetAllParentPRESENTATION(tempString, PRESENTATION);     //Recusive to higher level
        }

        /// <summary>
        /// Removes the mirror keys recorded for one file or folder by setting each to an empty
        /// string. Files clear id, presentation, modified time, both stat values, device and last
        /// processing time. Folders clear only presentation and folder id. FromFunction only
        /// prefixes the error log so a failure can be traced to the caller.
        /// </summary>
        private void DeleteFitemChangeMirrorValue(bool isFile, string FullPath, string FromFunction)
        {
            string strFileId = "";
            string strFolderId = "";
            string strPresentation = "";
            string strMT = "";
            string strFsMD5 = "";
            string strFs2MD5 = "";
            string strFileDevice = "";
            string strFileLastProcessingTime = "";

            // PRESENTATION is cleared for both files and folders. Every other key depends on
            // isFile.
            strPresentation = setMirrorValue("PRESENTATION", FullPath, "");

            // Keys that do not apply to the item's kind keep their empty initial values, so the
            // checks below see only the results of the writes that actually ran.
            if (isFile)
            {
                strFileId = setMirrorValue("FILE_ID", FullPath, "");
                strMT = setMirrorValue("FILE_MODIFIEDTIME", FullPath, "");
                strFsMD5 = setMirrorValue("FILE_STAT", FullPath, "");
                strFs2MD5 = setMirrorValue("FILE_STAT2", FullPath, "");
                strFileDevice = setMirrorValue("FILE_DEVICE", FullPath, "");
                strFileLastProcessingTime = setMirrorValue("FILE_LASTPROCESSINGTIME", FullPath, "");
            }
            else
            {
                // Folders store only a folder id in the mirror, so one key besides PRESENTATION is
                // enough to forget a folder.
                strFolderId = setMirrorValue("FOLDER_ID", FullPath, "");
            }

            // When every setMirrorValue reply is empty, all keys were cleared without error and
            // nothing is logged.
            if ((strFileId == "") && (strFolderId == "") && (strPresentation == "") && (strMT == "") && (strFsMD5 == "") && (strFs2MD5 == "") && (strFileDevice == "") && (strFileLastProcessingTime == ""))
            {
                return;
            }
            else if(((strFileId+ strFolderId+ strPresentation + strMT + strFsMD5+ strFs2MD5+ strFileDevice+ strFileLastProcessingTime).IndexOf("PathTooLongException") >= 0))
            {
                // The replies are joined and searched as one string, so a PathTooLongException
                // from any single key is enough to report the path once. Replies with other error
                // text are not logged.
                debugLog("ERROR", FromFunction + " setMirrorValue Error! PathTooLongException !" + FullPath);
                updateProblemFileList(FullPath, "-30", 2);
            }
            
            return;
        }

        /// <summary>
        /// Processes each file node of one server folder listing. It returns "0" when every node
        /// was either handled or skipped on purpose. It returns "DFi Error" when at least one node
        /// failed, and a "DFi ..." text when the run is stopped early. A failure on one node sets
        /// bOneOrMoreError and the loop moves on, so one bad file does not block the others. The
        /// two early "DFi Pass" returns stop processing of all remaining nodes.
        /// </summary>
        public string downloadFolder_downloadFile(string downloadPath, string stringID, string inUserId, ref XmlNodeList fileNodes, string inPrivilege, long FileSizeLimit, string FileExtLimit)
        {
            XmlNodeList xmlNodes;
            // The rights object is used only where a local file exists with no mirrored id, to
            // choose between keeping the local copy and overwriting it from the server.
            PrivilegeRight fprr = GetRightFromPrivilege(inPrivilege, inUserId);
            bool bOneOrMoreError = false;

            try
            {
                // A null list skips the loop entirely, and the method returns "0".
                if (fileNodes != null)
                    for (int loop = 0; loop <= fileNodes.Count - 1; loop++)
                    {
                        // Each node starts out owned by the signed-in user. A contributor element
                        // marks a node added by another user, and an empty contributor also falls
                        // back to the signed-in user.
                        string currentUserID = userID;
                        bool isUserValidForCreateFolder = true;

                        try         //Check if this node under Share User
                        {
                            if (fileNodes[loop].SelectNodes("contributor").Count > 0)
                            {
                                currentUserID = fileNodes[loop].SelectNodes("contributor")[0].InnerText;

                                if (string.IsNullOrEmpty(currentUserID)) currentUserID = userID;
                            }

                            // Character index 1 of inPrivilege is checked when the node belongs to
                            // someone else, and "0" there excludes the node. If inPrivilege is
                            // null or shorter than two characters, Substring throws, the empty
                            // catch swallows the exception, and the node stays allowed at this
                            // step.
                            if (currentUserID != userID)
                                if (inPrivilege.Substring(1, 1) == "0") isUserValidForCreateFolder = false;     //No Right to Add file in this folder, 11FE 11 FE 11 EE
                        }
                        catch
                        {

                        }

                        if (!isUserValidForCreateFolder)
                        {
                            continue;
                        }

                        // These are declared outside the try so the PathTooLongException handler
                        // can report the path built so far.
                        string privilege = "";
                        string filePath = "";
                        string strDecode = "";

                        try
                        {
                            bool isRoot = false;
                            string strDecode2 = "";

                            // Nodes without a display element are treated as root entries. Their
                            // name comes from rawfilename and is used as-is, while other names are
                            // Base64-decoded at the next step.
                            if (fileNodes[loop].SelectNodes("display").Count == 0)
                            {
                                isRoot = true;
                                strDecode2 = fileNodes[loop].SelectNodes("rawfilename")[0].InnerText;
                            }
                            else
                            {
                                strDecode2 = fileNodes[loop].SelectNodes("display")[0].InnerText;
                            }

                            if (isRoot)
                            {
                                // The privilege is read only for root nodes. When it is missing or
                                // empty, it falls back to inPrivilege and then to "FF".
                                try { privilege = fileNodes[loop].SelectNodes("privilege")[0].InnerText; }
                                catch { }

                                if (string.IsNullOrEmpty(privilege)) privilege = inPrivilege;
                                if (string.IsNullOrEmpty(privilege)) privilege = "FF";
                            }

                            // Another user's node requires index 1 of inPrivilege to be non-"0",
                            // and the signed-in user's own node requires index 0. A "0" at the
                            // required position skips the node.
                            if ((currentUserID != userID))
                            {
                                if (inPrivilege.Substring(1, 1) == "0") continue;   //No right of Write
                            }
                            else
                            {
                                if (inPrivilege.Substring(0, 1) == "0") continue;       //No right of Read
                            }

                            if (strDecode2.Length > 0)
                            {
                                // If backup is disabled or sync is disabled, the whole call
                                // returns at once with a "DFi Pass" text, and later nodes in the
                                // list are not processed. That text is not "0", so
                                // downloadFolder_download counts it as a failure.
                                if ((getBackupEnable() == "0") || (getDisableSync() == "1"))
                                {
                                    return "DFi Pass Sync Disable or BackupEnable false";
                                }
                                else
                                {
                                    string strDecode1 = strDecode2;
                                    // Only display names are decoded. An empty decode result skips
                                    // the node without marking an error.
                                    if (!isRoot) strDecode1 = SimpleBase64.Decode(strDecode2);

                                    if (string.IsNullOrEmpty(strDecode1))
                                    {
                                        continue;
                                    }

                                    strDecode2 = strDecode1;

                                    strDecode = "";
                                    // createdtime is required. If the element is missing, Item(0)
                                    // is null, the access throws, and the general catch below logs
                                    // the node and marks an error. The value is passed to
                                    // downloadFile as strDecode.
                                    strDecode = fileNodes.Item(loop).SelectNodes("createdtime").Item(0).InnerText;
                                    // The local target is always downloadPath plus a backslash
                                    // plus the decoded name.
                                    filePath = downloadPath + "\\" + strDecode2;

                                    // Server names containing this marker are never downloaded and
                                    // are not counted as errors.
                                    if (strDecode2.IndexOf("(virus infected)") != -1)
                                    {
                                        debugLog("INFO", "Virus infected, skip this download:" + strDecode2);
                                        continue;
                                    }

                                    // Names the local file system would reject are skipped and
                                    // logged but not counted as errors.
                                    if (ifContainInvalidChar(strDecode2))
                                    {
                                        debugLog("INFO", "Contain invalid char, skip this download:" + strDecode2);
                                        continue;
                                    }
                                }
                            }
                            else
                            {
                                continue;
                            }

                            // The server file id is used for the download, the attribute updates,
                            // the server delete and the getentryinfo check. A missing id element
                            // throws here and is caught by the general handler below.
                            string id = fileNodes.Item(loop).SelectNodes("id").Item(0).InnerText;

                            long server_modified_time = 0;
                            long server_filesize = 0;
                            string server_machinename = "";
                            string server_appfn = "";

                            // showTEST is a local constant false, so none of the numbered trace
                            // lines in this block are written.
                            bool showTEST = false;

                            if (showTEST) debugLog("INFO", "server_modified_time 1:" + server_modified_time);

                            // Non-root nodes first try the x-timeforsynccheck attribute as the
                            // server time. Any parse failure or missing element leaves the time at
                            // 0, and the block below then falls back to lastmodifiedtime. Root
                            // nodes use lastmodifiedtime directly. In both cases a missing or
                            // non-numeric size becomes 0.
                            if (!isRoot)
                            {
                                if (showTEST) debugLog("INFO", "server_modified_time 2:" + server_modified_time);
                                if (fileNodes.Item(loop).SelectNodes("attribute") != null)
                                {
                                    if (showTEST) debugLog("INFO", "server_modified_time 3:" + server_modified_time);
                                    try
                                    {
                                        xmlNodes = fileNodes.Item(loop).SelectNodes("attribute");

                                        try { server_appfn = xmlNodes.Item(0).SelectNodes("finfo").Item(0).InnerText; }
                                        catch { server_appfn = ""; }

                                        try { server_machinename = xmlNodes.Item(0).SelectNodes("x-machinename").Item(0).InnerText; }
                                        catch { server_machinename = ""; }

                                        // Size is read here as well as in the fallback block, so
                                        // it is set even when the sync time is found.
                                        try { server_filesize = Convert.ToInt64(fileNodes.Item(loop).SelectNodes("size").Item(0).InnerText); }
                                        catch { server_filesize = 0; }

                                        try
                                        {
                                            if (showTEST) debugLog("INFO", "server_modified_time 4:" + server_modified_time);
                                            server_modified_time = Convert.ToInt64(xmlNodes.Item(0).SelectNodes("x-timeforsynccheck").Item(0).InnerText);
                                            if (showTEST) debugLog("INFO", "server_modified_time 5:" + server_modified_time);
                                        }
                                        catch (Exception ex0)
                                        {
                                            if (showTEST) debugLog("INFO", "server_modified_time 6:" + ex0.Message);
                                            server_modified_time = 0;
                                        }
                                    }
                                    catch (Exception ex1)
                                    {
                                        if (showTEST) debugLog("INFO", "server_modified_time 7:" + ex1.Message);
                                    }
                                }

                                //無法取得server_modified_time
                                if (server_modified_time == 0)
                                {
                                    if (showTEST) debugLog("INFO", "server_modified_time 8:" + server_modified_time);
                                    try { server_filesize = Convert.ToInt64(fileNodes.Item(loop).SelectNodes("size").Item(0).InnerText); }
                                    catch { server_filesize = 0; }

                                    try
                                    {
                                        if (showTEST) debugLog("INFO", "server_modified_time 9:" + server_modified_time);
                                        server_modified_time = Convert.ToInt64(fileNodes.Item(loop).SelectNodes("lastmodifiedtime").Item(0).InnerText);
                                        if (showTEST) debugLog("INFO", "server_modified_time 10:" + server_modified_time);
                                    }
                                    catch (Exception ex0)
                                    {
                                        if (showTEST) debugLog("INFO", "server_modified_time 11:" + ex0.Message);
                                        server_modified_time = 0;
                                    }
                                }
                            }
                            else
                            {
                                if (showTEST) debugLog("INFO", "server_modified_time 12:" + server_modified_time);
                                try { server_filesize = Convert.ToInt64(fileNodes.Item(loop).SelectNodes("size").Item(0).InnerText); }
                                catch { server_filesize = 0; }

                                try
                                {
                                    if (showTEST) debugLog("INFO", "server_modified_time 13:" + server_modified_time);
                                    server_modified_time = Convert.ToInt64(fileNodes.Item(loop).SelectNodes("lastmodifiedtime").Item(0).InnerText);
                                    if (showTEST) debugLog("INFO", "server_modified_time 14:" + server_modified_time);
                                }
                                catch (Exception ex1)
                                {
                                    if (showTEST) debugLog("INFO", "server_modified_time 15:" + ex1.Message);
                                    server_modified_time = 0;
                                }
                            }

                            // An empty FILE_ID in the mirror means this path was never recorded as
                            // synced. Together with File.Exists, it selects the branch below.
                            string Local_FITEM_ID = getMirrorValue("FILE_ID", filePath);
                            bool isDownload = true;

                            // A limit of 0 or less disables the size check. For example, with a
                            // limit of 1048576 and a server size of 2000000, the file is skipped
                            // and listed with "-221:1048576". A size that failed to parse is 0 and
                            // always passes. The extension check runs only when the size check
                            // passes.
                            if ((FileSizeLimit > 0) && (server_filesize > FileSizeLimit))
                            {
                                debugLog("INFO", "downloadFolder_downloadFile download File pass(1), Server fileSize>" + FileSizeLimit + "   Path:" + filePath);
                                updateProblemFileList(filePath, "-221:" + FileSizeLimit, 2);
                                isDownload = false;
                            }
                            else if (!IsFileExtCanSync(filePath, FileExtLimit))
                            {
                                debugLog("INFO", "downloadFolder_downloadFile download File pass(1), file Ext Limit(" + FileExtLimit + "), Path:" + filePath);
                                updateProblemFileList(filePath, "-100", 2);
                                isDownload = false;
                            }

                            // Skipped files are not counted as errors, so a folder holding only
                            // oversized files can still return "0".
                            if (isDownload)
                            {
                                //Server  端有新檔案，而且本地並無 mirror
                                if ((!File.Exists(filePath)) && (Local_FITEM_ID == ""))
                                {
                                    debugLog("INFO", "server has a new file, and local has no mirror info, download this file:" + filePath + ", fileid = " + id);
                                    bool dretstr = false;
                                    try
                                    {
                                        // An empty inUserId, or one equal to the signed-in user,
                                        // passes "" so downloadFile acts as the signed-in user.
                                        // Any other value is passed through as the owner of a
                                        // shared file.
                                        if (string.IsNullOrEmpty(inUserId) || (inUserId == userID)) dretstr = downloadFile(filePath, id, server_modified_time, false, stringID, server_machinename, server_filesize, server_appfn, strDecode, "");
                                        else dretstr = downloadFile(filePath, id, server_modified_time, false, stringID, server_machinename, server_filesize, server_appfn, strDecode, inUserId);
                                    }
                                    catch (Exception DODNFEX0)
                                    {
                                        debugLog("ERROR", "downloadFile error:" + DODNFEX0.Message);
                                        dretstr = false;
                                    }

                                    if (dretstr)
                                    {
                                        // Attribute write-back runs only when no server time was
                                        // available. The local write time after the download, in
                                        // seconds since unix_start_time, then becomes the server's
                                        // sync time.
                                        if (server_modified_time == 0)
                                        {
                                            FileInfo d_fileinfo = new System.IO.FileInfo(filePath);
                                            UInt64 mt_dl = 0;
                                            int fn_dl = 0;

                                            // If the file length does not fit in an int, the
                                            // conversion throws after mt_dl is already set, so the
                                            // time is still used.
                                            try { mt_dl = Convert.ToUInt64((d_fileinfo.LastWriteTimeUtc - unix_start_time).TotalSeconds); fn_dl = Convert.ToInt32(d_fileinfo.Length); }
                                            catch { }

                                            int rcode = 0;

                                            if (!isRoot)
                                            {
                                                xmlNodes = fileNodes.Item(loop).SelectNodes("attribute");

                                                string xmlAttr = "";
                                                if (xmlNodes.Item(0).InnerXml != null) xmlAttr = xmlNodes.Item(0).InnerXml;

                                                // rcode is the position of the opening sync tag in
                                                // the attribute's inner XML, or -1 if the tag is
                                                // absent.
                                                rcode = xmlAttr.IndexOf("<x-timeforsynccheck>");

                                                if (xmlNodes != null)
                                                {
                                                    if (xmlNodes.Count > 0)
                                                    {
                                                        if (rcode != -1)
                                                        {
                                                            try
                                                            {
                                                                // The edit changes the XmlNode itself, so the
                                                                // caller's node list also sees the new sync time.
                                                                // The InnerXml read next includes it.
                                                                xmlNodes.Item(0).SelectNodes("x-timeforsynccheck").Item(0).InnerText = mt_dl.ToString();
                                                            }
                                                            catch { }

                                                            try
                                                            {
                                                                if (string.IsNullOrEmpty(inUserId) || (inUserId == userID))
                                                                {
                                                                    // The request body is the updated attribute wrapped
                                                                    // with the session token, the etag value and the
                                                                    // acting user. It is posted to the relay's
                                                                    // updateattribute endpoint, and the reply is not
                                                                    // checked.
                                                                    xmlAttr = "<attribute>" + xmlNodes.Item(0).InnerXml; xmlAttr += "</attribute>";
                                                                    xmlAttr = "<updateattribute><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid><fileid>" + id + "</fileid>" + xmlAttr + "</updateattribute>";
                                                                }
                                                                else
                                                                {
                                                                    xmlAttr = "<attribute>" + xmlNodes.Item(0).InnerXml; xmlAttr += "</attribute>";
                                                                    xmlAttr = "<updateattribute><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + inUserId + "</userid><fileid>" + id + "</fileid>" + xmlAttr + "</updateattribute>";
                                                                }

                                                                string UpdAtt1R7 = postData(SURL1.infoRelayURL + "/file/updateattribute/", xmlAttr, false);
                                                                debugLog("INFO", "update sync time to server 1, file:" + filePath + ", fileid = " + id);
                                                            }
                                                            catch
                                                            {
                                                            }
                                                        }
                                                    }
                                                }
                                                else //attribute node not exist, create
                                                {
                                                    // The value is spliced by keeping the text before
                                                    // the opening tag and the text from the closing tag
                                                    // onward, and writing the new time between them. For
                                                    // example, with inner XML
                                                    // "<a>1</a><x-timeforsynccheck>0</x-timeforsynccheck>"
                                                    // and mt_dl 1700, the result is
                                                    // "<a>1</a><x-timeforsynccheck>1700</x-timeforsynccheck>".
                                                    int startPos = xmlAttr.IndexOf("</x-timeforsynccheck>");
                                                    string childInnerTEXT = xmlAttr.Substring(startPos);
                                                    xmlAttr = xmlAttr.Substring(0, rcode);
                                                    xmlAttr += "<x-timeforsynccheck>"; xmlAttr += mt_dl.ToString();

                                                    xmlAttr = "<attribute>" + xmlAttr; xmlAttr += childInnerTEXT; xmlAttr += "</attribute>";

                                                    if (string.IsNullOrEmpty(inUserId) || (inUserId == userID))
                                                    {
                                                        xmlAttr = "<updateattribute><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid><fileid>" + id + "</fileid>" + xmlAttr + "</updateattribute>";
                                                    }
                                                    else
                                                    {
                                                        xmlAttr = "<updateattribute><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + inUserId + "</userid><fileid>" + id + "</fileid>" + xmlAttr + "</updateattribute>";
                                                    }

                                                    string UpdAtt2R7 = postData(SURL1.infoRelayURL + "/file/updateattribute/", xmlAttr, false);
                                                    debugLog("INFO", "update sync time to server 2, file:" + filePath + ", fileid = " + id);
                                                }
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Only a failed or throwing download marks the folder as
                                        // failed. Attribute update failures are swallowed above.
                                        bOneOrMoreError = true;
                                    }
                                }
                                //Local已經有此檔案，或是 Mirror
                                else
                                {
                                    // The loop body runs at most twice. afterCheck is set after
                                    // the first getentryinfo mismatch, and a second mismatch
                                    // exits.
                                    bool afterCheck = false;

                                    while (true)
                                    {
                                        long server_modi_time_mirror = 0;
                                        // A missing or non-numeric mirror time parses to 0 through
                                        // the empty catch. It is re-read on each pass so a
                                        // download in the first pass is taken into account.
                                        try { server_modi_time_mirror = Convert.ToInt64(getMirrorValue("FILE_MODIFIEDTIME", filePath)); }
                                        catch { }

                                        long d_fileMt = 0;
                                        int fn = 0;

                                        try
                                        {
                                            FileInfo d_fileinfo = new System.IO.FileInfo(filePath);
                                            // The local write time is converted to whole seconds
                                            // since unix_start_time so it can be compared directly
                                            // with the mirror and server times, which use the same
                                            // integer form.
                                            d_fileMt = Convert.ToInt64((d_fileinfo.LastWriteTimeUtc - unix_start_time).TotalSeconds);
                                            fn = Convert.ToInt32(d_fileinfo.Length);
                                        }
                                        catch { }

                                        // To reach this branch, the file is on disk or has a
                                        // mirrored id. So when the file is missing, Local_FITEM_ID
                                        // is always non-empty and the break below always runs.
                                        if (!File.Exists(filePath)) //本地檔案不存在
                                        {
                                            if (!string.IsNullOrEmpty(Local_FITEM_ID))
                                            {
                                                //如果Server檔案現在存在，本機有Mirror資料，而且PRESENTATION=1(應該存在)，那麼就要去刪除Server檔案…
                                                if (getPresentation(filePath) == "1")
                                                {
                                                    debugLog("INFO", "server has a new file, local has no this file, but local has mirror info, delete server file:" + filePath + ", fileid = " + id);
                                                    if (dropSyncFromServer)
                                                    {
                                                        // With dropSyncFromServer set, the whole file pass
                                                        // ends here instead of deleting on the server, and
                                                        // the remaining nodes are not processed.
                                                        return "DFi Pass dropSyncFromServer";
                                                    }
                                                    else
                                                    {
                                                        if (deleteFolderFile("FILE", id, false, inUserId))
                                                        {
                                                            // The mirror keys are cleared only after the server
                                                            // delete succeeds. If the delete fails, the mirror
                                                            // still records the file and the delete is tried
                                                            // again on a later run.
                                                            DeleteFitemChangeMirrorValue(true, filePath, "downloadFile: downloadFolder_downloadFile delete server file");
                                                        }
                                                    }
                                                }
                                                break;
                                            }
                                        }
                                        else
                                        {
                                            #region New Download Sync

                                            if (!string.IsNullOrEmpty(Local_FITEM_ID))
                                            {
                                                // When a mirrored local file exists but the server
                                                // has no usable time, the server copy is downloaded
                                                // over it, and the local time read before the
                                                // download is posted as the sync attribute. This
                                                // path breaks without the getentryinfo check.
                                                if (server_modified_time == 0)
                                                {
                                                    debugLog("INFO", "server time =0 downlaod:" + filePath + ", fileid = " + id);
                                                    bool dretstr = false;

                                                    try
                                                    {
                                                        if (string.IsNullOrEmpty(inUserId)) dretstr = downloadFile(filePath, id, server_modified_time, false, stringID, server_machinename, server_filesize, server_appfn, strDecode, "");
                                                        else dretstr = downloadFile(filePath, id, server_modified_time, false, stringID, server_machinename, server_filesize, server_appfn, strDecode, inUserId);
                                                    }
                                                    catch (Exception EXDFF3)
                                                    {
                                                        debugLog("ERROR", "downloadFile error:" + EXDFF3.Message);
                                                        dretstr = false;
                                                    }

                                                    if (dretstr)
                                                    {
                                                        if (!isRoot)
                                                        {
                                                            xmlNodes = fileNodes.Item(loop).SelectNodes("attribute");

                                                            string xmlAttr = ""; 
                                                            try { xmlAttr = xmlNodes.Item(0).InnerXml; }
                                                            catch { }

                                                            int rcode = xmlAttr.IndexOf("<x-timeforsynccheck>");

                                                            // Without an existing sync tag, a new one is
                                                            // appended after the current attribute content. For
                                                            // example, inner XML "<a>1</a>" with d_fileMt 1500
                                                            // becomes
                                                            // "<attribute><a>1</a><x-timeforsynccheck>1500</x-timeforsynccheck></attribute>".
                                                            if (rcode == -1)
                                                            {
                                                                xmlAttr = "<attribute>" + xmlAttr; 
                                                                xmlAttr += "<x-timeforsynccheck>";
                                                                xmlAttr += d_fileMt.ToString();
                                                                xmlAttr += "</x-timeforsynccheck>";
                                                                xmlAttr += "</attribute>";

                                                                if (string.IsNullOrEmpty(inUserId) || (inUserId == userID))
                                                                {
                                                                    xmlAttr = "<updateattribute><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid><fileid>" + id + "</fileid>" + xmlAttr + "</updateattribute>";
                                                                }
                                                                else
                                                                {
                                                                    xmlAttr = "<updateattribute><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + inUserId + "</userid><fileid>" + id + "</fileid>" + xmlAttr + "</updateattribute>";
                                                                }

                                                                string UpdAtt3R7 = postData(SURL1.infoRelayURL + "/file/updateattribute/", xmlAttr, false);
                                                                debugLog("INFO", "add sync time to server file:" + filePath + ", fileid = " + id);
                                                            }
                                                            else  //有 <attribute> 且有 <x-timeforsynccheck>
                                                            {
                                                                // The same splice as in the first download branch
                                                                // replaces only the text between the sync tags and
                                                                // keeps every other attribute child in place.
                                                                int startPos = xmlAttr.IndexOf("</x-timeforsynccheck>");
                                                                string childInnerTEXT = xmlAttr.Substring(startPos);
                                                                xmlAttr = xmlAttr.Substring(0, rcode);

                                                                xmlAttr += "<x-timeforsynccheck>";
                                                                xmlAttr += d_fileMt.ToString();
                                                                xmlAttr = "<attribute>" + xmlAttr;
                                                                xmlAttr += childInnerTEXT;
                                                                xmlAttr += "</attribute>";

                                                                if (string.IsNullOrEmpty(inUserId) || (inUserId == userID))
                                                                {
                                                                    xmlAttr = "<updateattribute><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid><fileid>" + id + "</fileid>" + xmlAttr + "</updateattribute>";
                                                                }
                                                                else
                                                                {
                                                                    xmlAttr = "<updateattribute><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + inUserId + "</userid><fileid>" + id + "</fileid>" + xmlAttr + "</updateattribute>";
                                                                }

                                                                string UpdAtt5R7 = postData(SURL1.infoRelayURL + "/file/updateattribute/", xmlAttr, false);
                                                                debugLog("INFO", "update sync time to server file:" + filePath + ", fileid = " + id);
                                                            }
                                                        }
                                                    }
                                                    else
                                                    {
                                                        bOneOrMoreError = true;
                                                    }

                                                    break;
                                                }

                                                // When the local write time equals the mirror time,
                                                // the file has not changed locally since the last
                                                // sync, so the mirror and server times decide. With
                                                // local 1000 and mirror 1000: server 1000 does
                                                // nothing, server 1200 downloads, and server 900
                                                // clears the mirror time. Any local change since the
                                                // sync leads to the break below without a download.
                                                if (d_fileMt == server_modi_time_mirror)     //本機上次 Sync時間與Mirror相同，可進行比較…
                                                {
                                                    if (server_modi_time_mirror == server_modified_time)	//Mirror和Server端相同，不下載
                                                    {
                                                        break;
                                                    }
                                                    else if (server_modi_time_mirror < server_modified_time)//Server有新版本(Mirror的較舊)，應該要Download
                                                    {
                                                        debugLog("INFO", "server has a new file, local has the file, server time > local time, download this file:" + filePath + ", fileid = " + id);
                                                        bool dretstr = false;
                                                        try
                                                        {
                                                            if (string.IsNullOrEmpty(inUserId)) dretstr = downloadFile(filePath, id, server_modified_time, false, stringID, server_machinename, server_filesize, server_appfn, strDecode, "");
                                                            else dretstr = downloadFile(filePath, id, server_modified_time, false, stringID, server_machinename, server_filesize, server_appfn, strDecode, inUserId);
                                                        }
                                                        catch (Exception DODFEXR3)
                                                        {
                                                            debugLog("ERROR", "downloadFile ERROR:" + DODFEXR3.Message);
                                                        }

                                                        if (!dretstr) bOneOrMoreError = true;
                                                    }
                                                    else if (server_modi_time_mirror > server_modified_time)//Server端較舊
                                                    {
                                                        // Clearing the mirror time makes the local and
                                                        // mirror times differ from now on, so the next
                                                        // comparison takes the no-download path and the
                                                        // local copy is left in place for upload.
                                                        ClearLocalMirrorInfoForWaitUpload(filePath);
                                                        break;
                                                    }
                                                }
                                                else
                                                {
                                                    break;
                                                }
                                            }
                                            else
                                            {
                                                // A local file with no mirrored id is kept when the
                                                // user can create or write, whichever time is newer.
                                                // Both cases break without downloading and differ
                                                // only in the log text.
                                                if (fprr.CanCreate || fprr.CanWrite)
                                                {
                                                    if (!(d_fileMt < server_modified_time))
                                                    {
                                                        debugLog("INFO", "server has file, but local has newer version, server file will be updated:" + filePath + ", fileid = " + id);
                                                        break;
                                                    }

                                                    debugLog("INFO", "server has file, but server has newer version, server file will be updated:" + filePath + ", fileid = " + id);
                                                    break;
                                                }

                                                // Without create or write rights, the local file
                                                // cannot be pushed, so the server copy overwrites
                                                // it. This then falls through to the getentryinfo
                                                // check.
                                                debugLog("INFO", "local has new file, but server readonly, download this file:" + filePath + ", fileid = " + id);
                                                bool dretstr = false;
                                                try
                                                {
                                                    if (string.IsNullOrEmpty(inUserId)) dretstr = downloadFile(filePath, id, server_modified_time, false, stringID, server_machinename, server_filesize, server_appfn, strDecode, "");
                                                    else dretstr = downloadFile(filePath, id, server_modified_time, false, stringID, server_machinename, server_filesize, server_appfn, strDecode, inUserId);
                                                }
                                                catch (Exception DODFEXR4)
                                                {
                                                    debugLog("ERROR", "downloadFile ERROR:" + DODFEXR4.Message);
                                                }

                                                if (!dretstr) bOneOrMoreError = true;
                                            }

                                            #endregion
                                        }

                                        #region Validate Failed Checking Before Download
                                        // This check is reached only after a download, in the
                                        // mirror-time comparison or in the read-only overwrite. It
                                        // fetches the entry again and compares the server's file
                                        // size and sync time with the values used for the
                                        // download.
                                        string postObjMaster = "";
                                        string retstrR7 = "";

                                        // An empty id cannot be queried. It counts as a failure,
                                        // and retstrR7 is still empty at this point.
                                        if (string.IsNullOrEmpty(id))
                                        {
                                            if (ShowAllLog) debugLog("ERROR", "DownloadFolder download file Error getentryinfo 1! :" + retstrR7);
                                            else debugLog("ERROR", "DownloadFolder download file Error getentryinfo 1!");
                                            bOneOrMoreError = true;
                                            break;
                                        }

                                        if (string.IsNullOrEmpty(inUserId) || (inUserId == userID))
                                        {
                                            postObjMaster = "<getentryinfo><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><entryid>" + id + "</entryid><isfolder>0</isfolder><userid>" + userID + "</userid></getentryinfo>";
                                        }
                                        else
                                        {
                                            postObjMaster = "<getentryinfo><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><entryid>" + id + "</entryid><isfolder>0</isfolder><userid>" + inUserId + "</userid></getentryinfo>";
                                        }

                                        retstrR7 = postData(SURL1.infoRelayURL + "/fsentry/getentryinfo/", postObjMaster, false);

                                        // Any reply without a status of 0 counts as a failure for
                                        // this node, and the loop ends without a retry.
                                        if (retstrR7.IndexOf("<status>0</status>") == -1)
                                        {
                                            if (ShowAllLog) debugLog("ERROR", "DownloadFolder download file Error getentryinfo! :" + retstrR7);
                                            else debugLog("ERROR", "DownloadFolder download file Error getentryinfo!");
                                            bOneOrMoreError = true;
                                            break;
                                        }
                                        else
                                        {
                                            try
                                            {
                                                XmlDocument xdR7 = new XmlDocument();
                                                xdR7.LoadXml(retstrR7);
                                                XmlNodeList xmllistR7 = xdR7.SelectNodes("getentryinfo");

                                                long SESTAMPR7 = 0;
                                                long CSTAMPR7 = 0;

                                                // When the attribute element has empty text, both
                                                // stamps stay 0, so the entry counts as unchanged
                                                // only if the server time and size used above were
                                                // also 0.
                                                if (xmllistR7.Item(0).SelectNodes("attribute").Item(0).InnerText != "")      //Attribute判斷時間
                                                {
                                                    try
                                                    {
                                                        xmlNodes = xmllistR7.Item(0).SelectNodes("attribute");
                                                        SESTAMPR7 = Convert.ToInt64(xmllistR7.Item(0).SelectNodes("filesize").Item(0).InnerText);
                                                        CSTAMPR7 = Convert.ToInt64(xmlNodes.Item(0).SelectNodes("x-timeforsynccheck").Item(0).InnerText);
                                                    }
                                                    catch
                                                    {
                                                        // An attribute without a sync time or size, or with
                                                        // non-numeric values, ends the check without marking
                                                        // an error.
                                                        break;
                                                    }
                                                }

                                                // Matching time and size, for example 1700 and 2048
                                                // both times, confirm that the file downloaded is
                                                // still the current server version.
                                                if ((CSTAMPR7 == server_modified_time) && (SESTAMPR7 == server_filesize)) break;

                                                debugLog("INFO", "server_modified_time or server_filesize Change, retry download!");

                                                // On the first mismatch, afterCheck is set and the
                                                // loop body runs again from the mirror and local
                                                // time comparison. A second mismatch gives up
                                                // without marking an error.
                                                if (afterCheck)
                                                {
                                                    debugLog("INFO", "server_modified_time or server_filesize Change, retry download pass(just 1)!");
                                                    break;
                                                }
                                                else
                                                {
                                                    afterCheck = true;
                                                    CSTAMPR7 = server_modified_time;
                                                    SESTAMPR7 = server_filesize;
                                                }
                                            }
                                            catch //不處理
                                            {
                                                // A reply that cannot be parsed as XML ends the
                                                // check for this node and is not counted as an
                                                // error.
                                                break;
                                            }
                                        }

                                        #endregion
                                    }
                                }
                            }
                        }
                        catch (PathTooLongException ex)
                        {
                            // filePath holds the joined path if it was built before the exception.
                            // Otherwise it is still empty.
                            string strTEMPPath = filePath;
                            
                            debugLog("ERROR", ex.Message);
                            debugLog("ERROR", "DownloadFolder download file Error! PathTooLongException !" + strTEMPPath);
                            // The same -30 code and severity 2 as in the mirror helpers, so
                            // path-length failures from both places appear together in the problem
                            // list.
                            updateProblemFileList(strTEMPPath, "-30", 2);
                            bOneOrMoreError = true;
                            
                        }
                        catch (Exception ex)
                        {
                            // Any other failure for this node is logged with its stack trace. The
                            // node counts as an error, and the loop continues with the next node.
                            debugLog("ERROR", "DownloadFolder Error message=" + ex.Message + "stack=" + ex.StackTrace);
                            // This log line decodes display again for non-root nodes. Root nodes,
                            // which have no display element, log the path built so far.
                            debugLog("ERROR", "DownloadFolder Error, files, file:" + ((fileNodes.Item(loop).SelectNodes("display").Count > 0) ? (downloadPath + "\\" + SimpleBase64.Decode(fileNodes.Item(loop).SelectNodes("display").Item(0).InnerText)) : filePath));
                            bOneOrMoreError = true;
                        }
                    }
            }
            catch (Exception ex0)
            {
                // This handler covers failures outside the per-node try blocks, such as the
                // contributor lookup or the rights check. It returns a "DFi ErrorF:" text with the
                // exception message and stops the whole pass.
                debugLog("ERROR", "downloadFolder_downloadFile: Unexpected Error." + ex0.Message);
                return "DFi ErrorF:" + ex0.Message;
            }

            // Returns "DFi Error" if any node failed and "0" otherwise. Skipped nodes do not count
            // as failures.
            if (bOneOrMoreError) return "DFi Error";
            else return "0";
        }
    }
}
