/*
 * Reconciles one local directory with the server's XML listing of its child folders and files
 * during a download pass, as part of the BulkProcess partial class. downloadFolder_downloadFolder
 * walks the server's folder nodes. It filters them by privilege and selective-sync rules, recovers
 * local renames through mirror FOLDER_ID values, then creates each folder or recurses into it with
 * downloadFolder. downloadFolder_MoveFile and downloadFolder_MoveFolder work from the local side:
 * they rename or recycle local entries so they follow the server listing, and they set the watcher
 * fields nowLocalDeletePath, nowServerMovePath and dropDeleteProcess around each change. State
 * passes between the passes through the mirror keys read and written with getMirrorValue and
 * setMirrorValue. renameFolderFile posts a rename request to the relay service and reduces the
 * reply to a short status code.
 */
using System;
using System.Text;
using System.IO;
using System.IO.Compression;
using System.Xml;
using System.Threading;
using System.Globalization;
using Obsaza.Utility;
using RalvoRio.Lorravel;
using Microsoft.VisualBasic.FileIO;

namespace RalvoRio.Lorravel
{
    partial class BulkProcess
    {
        //downloadFolder
        public String downloadFolder_downloadFolder(String downloadPath, String stringID, string inUserId, ref XmlNodeList folderNodes, String inPrivilege, long FileSizeLimit, string FileExtLimit)
        {
            // Returns "0" when no handled folder node failed. It returns "DFo Error" when at least
            // one node failed but the loop carried on, "DFo ErrorF:" plus a message when something
            // outside the per-node try throws, and a "DFo Pass" string when settings or
            // dropSyncFromServer stop the pass. Each node starts with full rights under the
            // current userID, and myRight is rebuilt per node so one contributor's rights never
            // carry over to the next node.
            PrivilegeRight myRight = new PrivilegeRight(true);
            // Collects failures across nodes so that one bad folder does not stop the rest from
            // being processed; it only decides the final return string.
            bool hasError = false;
            string WSResult;
            try
            {
                // A null or empty folderNodes falls straight through to the final return and
                // yields "0" with nothing done.
                if (folderNodes != null)
                {
                    if (folderNodes.Count > 0)
                    {
                        // The builder starts with this prefix, and folder names are appended only
                        // when a selective-sync rule skips them; comparing against debugStr at the
                        // end tells whether anything was added.
                        string debugStr = "downloadFolder_downloadFolder Pass UnSync Folder, folder:";
                        StringBuilder sbDebugString = new StringBuilder(debugStr);
                        for (int i = 0; i <= folderNodes.Count - 1; i++)
                        {
                            string uid = userID;
                            myRight = new PrivilegeRight(true);
                            try
                            {
                                // When the node names a contributor, that user's rights are looked
                                // up from inPrivilege. Any exception here, for example from
                                // GetRightFromPrivilege, is swallowed and leaves myRight at the
                                // full-rights default for this node.
                                if (folderNodes[i].SelectNodes("contributor").Count > 0)
                                {
                                    uid = folderNodes[i].SelectNodes("contributor")[0].InnerText;
                                    // An empty contributor element counts as the current user, so
                                    // the node is judged as the user's own folder.
                                    if (String.IsNullOrEmpty(uid)) uid = userID;
                                    myRight = GetRightFromPrivilege(inPrivilege, uid);
                                }
                            }
                            catch { }

                            // A node the resolved user cannot read is skipped without being
                            // counted as an error.
                            if (!myRight.CanRead)
                            {
                                continue;
                            }
                            string folderFullPath = "";
                            try
                            {
                                bool isRawName = false;
                                string FolderName = "";
                                string FolderPrivilege = "";

                                // Nodes without a display child carry a plain rawfoldername. Nodes
                                // with one carry a Base64 display name that is decoded below. A
                                // node with neither throws into the per-node catch and counts as
                                // an error.
                                if (folderNodes[i].SelectNodes("display").Count == 0)
                                {
                                    isRawName = true;
                                    FolderName = folderNodes[i].SelectNodes("rawfoldername")[0].InnerText;
                                }
                                else
                                {
                                    FolderName = folderNodes[i].SelectNodes("display")[0].InnerText;
                                }

                                if (isRawName)
                                {
                                    try
                                    {
                                        FolderPrivilege = folderNodes[i].SelectNodes("privilege")[0].InnerText;
                                    }
                                    catch { }

                                    if (string.IsNullOrEmpty(FolderPrivilege))
                                        FolderPrivilege = inPrivilege;

                                    if (string.IsNullOrEmpty(FolderPrivilege))
                                        FolderPrivilege = "FF";
                                }

                                // Picks which character of inPrivilege applies. A folder from
                                // another contributor is checked against the second character and
                                // the user's own folder against the first, and "0" skips the node.
                                // For example, "10" keeps own folders and skips others'. A
                                // privilege string shorter than two characters throws and is
                                // logged as a per-node error.
                                if (uid != userID)
                                {
                                    if (inPrivilege.Substring(1, 1) == "0") continue; //Only check Privilege and using MyUserID
                                }
                                else
                                {
                                    if (inPrivilege.Substring(0, 1) == "0") continue; //Only check Privilege and using Contributor
                                }

                                // A node whose name text is empty is skipped silently, with no
                                // folder created and no error recorded.
                                if (FolderName.Length > 0)
                                {
                                    // This check sits inside the loop, but it returns from the
                                    // whole method. The remaining nodes are not processed, and the
                                    // caller gets a pass string rather than "0".
                                    if (getBackupEnable() == "0" || getDisableSync() == "1")
                                    {
                                        return "DFo Pass Sync Disable or BackupEnable false";
                                    }

                                    string localFolderName = isRawName ? FolderName : Obsaza.Utility.SimpleBase64.Decode(FolderName);
                                    // Rejecting names with separators, colons or dot segments
                                    // means folderFullPath is always a direct child of
                                    // downloadPath. A rejected name is logged and skipped without
                                    // setting hasError.
                                    if (!IsSingleSegmentName(localFolderName))
                                    {
                                        debugLog("ERROR", "downloadFolder_downloadFolder: invalid folder name:" + localFolderName);
                                        continue;
                                    }
                                    folderFullPath = downloadPath + "\\" + localFolderName;

                                    string foldeID = folderNodes.Item(i).SelectNodes("id").Item(0).InnerText;
                                    string folderIDMirror = "";
                                    // Reads the server folder id the mirror holds for this path. A
                                    // null result is normalized to "", so the later branches treat
                                    // "no record" the same way whichever form it came in.
                                    folderIDMirror = getMirrorValue("FOLDER_ID", folderFullPath);
                                    if (folderIDMirror == null) folderIDMirror = "";
                                    string checkFolderName = "";

                                    // The path was built from localFolderName, so this is that
                                    // same name. Below it is lowercased with the current culture
                                    // for every selective-sync lookup.
                                    checkFolderName = System.IO.Path.GetFileName(folderFullPath);
                                    bool hasUnSyncSetting = false;
                                    // Exclusion is chosen by the parent id. Under the main sync
                                    // folder the name is looked up in SelectiveSyncRule, under the
                                    // team folder in SelectiveTeamRule, and otherwise in the
                                    // unsync list of whichever special folder has this id.
                                    if ((stringID == mainSyncFolderID && SelectiveSyncRule.ContainsKey(checkFolderName.ToLower(CultureInfo.CurrentCulture))))
                                    {
                                        sbDebugString.Append(checkFolderName);
                                        sbDebugString.Append(",");
                                        hasUnSyncSetting = true;
                                    }
                                    else if ((stringID == TeamFolderID && SelectiveTeamRule.ContainsKey(checkFolderName.ToLower(CultureInfo.CurrentCulture))))
                                    {
                                        sbDebugString.Append("(Team)" + checkFolderName);
                                        sbDebugString.Append(",");
                                        hasUnSyncSetting = true;
                                    }
                                    else
                                    {
                                        // Each specialFolderUnSyncList entry is a colon-delimited
                                        // string matched with colons on both sides. With
                                        // ":docs:tmp:", a folder named "Tmp" finds ":tmp:" and is
                                        // skipped, while "tm" does not match because ":tm:" is
                                        // absent.
                                        for (int bi = 0; bi < specialFolderListCount; bi++)
                                        {
                                            if (stringID == specialFolderIDList[bi])
                                            {
                                                if (specialFolderUnSyncList[bi].IndexOf(":" + checkFolderName.ToLower(CultureInfo.CurrentCulture) + ":") >= 0)
                                                {
                                                    sbDebugString.Append("(Business)" + checkFolderName);
                                                    sbDebugString.Append(",");
                                                    hasUnSyncSetting = true;
                                                    break;
                                                }
                                            }
                                        }
                                    }

                                    // An excluded folder is neither created nor downloaded, and it
                                    // does not count as an error; its name only appears in the
                                    // debug line.
                                    if (hasUnSyncSetting)
                                    {
                                        continue;
                                    }

                                    bool hasRename = false;
                                    string renameFolder = "";

                                    // The mirror remembers an id for this path but the directory
                                    // is gone, so a sibling directory carrying the same FOLDER_ID
                                    // is looked for. Such a sibling is taken to be the same folder
                                    // under a local name that differs from the server's.
                                    if (!string.IsNullOrEmpty(folderIDMirror) && !System.IO.Directory.Exists(folderFullPath))
                                    {
                                        try
                                        {
                                            // There is no break, so when several siblings carry
                                            // the id, the last one returned by GetDirectories
                                            // wins. The target path itself is excluded by a
                                            // case-insensitive comparison. Errors reading one
                                            // sibling are logged and the scan goes on.
                                            string []SubFolders = System.IO.Directory.GetDirectories(downloadPath);
                                            if (SubFolders.Length > 0)
                                            {
                                                string folderIDMirrorToCheck = "";
                                                foreach (string aFolder in SubFolders)
                                                {
                                                    try
                                                    {
                                                        folderIDMirrorToCheck = getMirrorValue("FOLDER_ID", aFolder);
                                                        if (folderIDMirrorToCheck == folderIDMirror && folderFullPath.ToLower() != aFolder.ToLower())
                                                        {
                                                            renameFolder = aFolder;
                                                            hasRename = true;
                                                        }
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        debugLog("Error", "check rename FOLDER when download folder error1:" + ex.Message);
                                                    }
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            debugLog("Error", "check rename FOLDER when download folder error2:" + ex.Message);
                                        }
                                    }

                                    if (hasRename)
                                    {
                                        try
                                        {
                                            // After the move, the folder id is written at the new
                                            // path, and both mirror records at the old path are
                                            // cleared. PRESENTATION at the new path is set to "",
                                            // so downloadFolder_MoveFolder will not delete this
                                            // folder until PRESENTATION is "1" again. The
                                            // directory now exists, so the else branch below
                                            // downloads its contents.
                                            System.IO.Directory.Move(renameFolder, folderFullPath);

                                            string re1 = "", re2 = "", re3 = "", re4 = "";

                                            re1 = setMirrorValue("FOLDER_ID", folderFullPath, foldeID);
                                            re2 = setMirrorValue("PRESENTATION", folderFullPath, "");
                                            re3 = setMirrorValue("FOLDER_ID", renameFolder, "");
                                            re4 = setMirrorValue("PRESENTATION", renameFolder, "");

                                            // setMirrorValue gives "" on success and otherwise a
                                            // text that is searched for "PathTooLongException".
                                            // Other failures are not acted on here.
                                            if (re1 == "" && re2 == "" && re3 == "" && re4 == "")
                                            {
                                                //OK
                                            }
                                            else
                                            {
                                                if ((re1 + re2 + re3 + re3).IndexOf("PathTooLongException") >= 0)
                                                {
                                                    debugLog("ERROR", "downloadFolder_downloadFolder: check rename FOLDER when download folder Error! PathTooLongException !" + folderFullPath);
                                                    updateProblemFileList(renameFolder, "-30", 2);
                                                }
                                            }
                                        }
                                        catch (PathTooLongException PathTooLongEx)
                                        {
                                            // A too-long path during the move records the old path
                                            // in the problem list with code -30 and marks the pass
                                            // as failed. Processing of this node still continues
                                            // with the existence checks below.
                                            debugLog("ERROR", PathTooLongEx.Message);
                                            debugLog("ERROR", "downloadFolder_downloadFolder: check rename FOLDER when download folder Error! PathTooLongException !" + renameFolder);
                                            updateProblemFileList(renameFolder, "-30", 2);
                                            hasError = true;
                                        }
                                        catch (Exception ex)
                                        {
                                            debugLog("ERROR", "downloadFolder_downloadFolder: check rename FOLDER when download folder Error:" + renameFolder + " errmsg:" + ex.Message);
                                            hasError = true;
                                        }
                                    }

                                    // A missing directory with no mirror id is a folder new from
                                    // the server. It is created, linked in the mirror, and then
                                    // filled by recursing into downloadFolder.
                                    if (!System.IO.Directory.Exists(folderFullPath) && string.IsNullOrEmpty(folderIDMirror)) //Filename unChanged and Mirror do not found
                                    {
                                        System.IO.Directory.CreateDirectory(folderFullPath);
                                        string localFolderAttr = null;
                                        localFolderAttr = checkFolderName;

                                        if (localFolderAttr == "NETWORK_ERROR")
                                            debugLog("Error", "getFolerAttr() in downloadFolder(): Network error.");

                                        if (!(localFolderAttr.IndexOf("hidden") == -1)) //Hidden
                                        {
                                            DirectoryInfo di = new DirectoryInfo(folderFullPath);
                                            di.Attributes = FileAttributes.Hidden;
                                            di = null;
                                        }

                                        string re1 = "", re2 = "";
                                        // FOLDER_ID and PRESENTATION "1" mark the folder as
                                        // synced. downloadFolder_MoveFolder requires both before
                                        // it will delete a local folder the server no longer
                                        // lists.
                                        re1 = setMirrorValue("FOLDER_ID", folderFullPath, foldeID);
                                        re2 = setMirrorValue("PRESENTATION", folderFullPath, "1");

                                        // Recurses with the new folder's id. A null or empty
                                        // inUserId is passed on as "". Any result other than "0"
                                        // counts as an error, but it is only logged when
                                        // ShowAllLog is on.
                                        if (string.IsNullOrEmpty(inUserId))
                                            WSResult = downloadFolder(folderFullPath, foldeID, "", inPrivilege, FileSizeLimit, FileExtLimit);
                                        else
                                            WSResult = downloadFolder(folderFullPath, foldeID, inUserId, inPrivilege, FileSizeLimit, FileExtLimit);
                                        if (WSResult != "0")
                                        {
                                            if(ShowAllLog)
                                                debugLog("ERROR", "DownloadFolder download folder Error 1!folderFullPath:" + folderFullPath + " rtn:" + WSResult);
                                            hasError = true;
                                        }

                                        // The mirror write results are checked after the recursive
                                        // download, so a too-long path still lets the download run
                                        // before the folder is listed as a problem.
                                        if (re1 == "" && re2 == "")
                                        {
                                            //OK
                                        }
                                        else
                                        {
                                            if ((re1 + re2).IndexOf("PathTooLongException") >= 0)
                                            {
                                                debugLog("ERROR", "downloadFolder: setMirrorValue Error! PathTooLongException !" + folderFullPath);
                                                updateProblemFileList(folderFullPath, "-30", 2);
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // The directory is still missing, but the mirror holds an
                                        // id, and no renamed sibling restored it. The folder is
                                        // therefore treated as deleted locally.
                                        if (!System.IO.Directory.Exists(folderFullPath) )
                                        {
                                            // Like the sync-disabled check, this returns from the
                                            // whole method and leaves the remaining nodes
                                            // unprocessed.
                                            if (dropSyncFromServer)
                                            {
                                                return "DFo Pass dropSyncFromServer";
                                            }
                                            string re1 = "", re2 = "";
                                            // The mirror records are cleaned through
                                            // DeleteFitemChangeMirrorValue only when
                                            // deleteFolderFile reports success. Either way the
                                            // node is skipped without a download and without
                                            // counting as an error.
                                            if (deleteFolderFile("FOLDER", foldeID, false, inUserId))
                                            {
                                                DeleteFitemChangeMirrorValue(false, folderFullPath, "downloadFile: delete local folder");
                                            }

                                            continue;
                                        }
                                        else
                                        {
                                            // An existing directory is simply refreshed by
                                            // recursing into downloadFolder with its server id.
                                            // Any result other than "0" marks the pass as failed.
                                            if (string.IsNullOrEmpty(inUserId))
                                                WSResult = downloadFolder(folderFullPath, foldeID, "", inPrivilege, FileSizeLimit, FileExtLimit);
                                            else
                                                WSResult = downloadFolder(folderFullPath, foldeID, inUserId, inPrivilege, FileSizeLimit, FileExtLimit);
                                            if (WSResult != "0")
                                            {
                                                if(ShowAllLog)
                                                    debugLog("ERROR", "DownloadFolder download folder Error 2!folderFullPath:" + folderFullPath + "  rtn:" + WSResult);
                                                hasError = true;
                                            }
                                        }
                                    }
                                }
                            }

                            catch (PathTooLongException PathTooLongEx)
                            {
                                // A too-long path anywhere in the node's handling lists
                                // folderFullPath with code -30. That path is still "" if the
                                // failure came before it was built.
                                debugLog("ERROR", PathTooLongEx.Message);
                                debugLog("ERROR", "downloadFolder: download folder Error! PathTooLongException !" + folderFullPath);
                                updateProblemFileList(folderFullPath, "-30", 2);

                                hasError = true;
                            }
                            catch (Exception ex)
                            {
                                // folderFullPath may still be "" here, so when a display child
                                // exists the path is rebuilt by decoding it again for the log
                                // line.
                                debugLog("ERROR", "DownloadFolder Error, folders, folder:" + (folderNodes.Item(i).SelectNodes("display").Count > 0 ? downloadPath + "\\" + Obsaza.Utility.SimpleBase64.Decode(folderNodes.Item(i).SelectNodes("display").Item(0).InnerText) : folderFullPath) + " message=" + ex.Message+"stack="+ex.StackTrace);
                                hasError = true;
                            }
                        }
                        // The skipped-folder summary is logged only when ShowAllLog is on and at
                        // least one name was appended after the prefix.
                        if (ShowAllLog)
                            if (sbDebugString.ToString() != debugStr)
                                debugLog("INFO", sbDebugString.ToString());
                        sbDebugString = null;
                    }
                }
            }
            catch (Exception ex)
            {
                // Reached only by failures outside the per-node try. The result carries the
                // message, and hasError is not consulted.
                debugLog("ERROR", "downloadFolder_downloadFolder: Unexpected Error." + ex.Message);
                return "DFo ErrorF:" + ex.Message;
            }
            if (hasError)
                return "DFo Error";
            else
                return "0";
        }

        /// <summary>
        /// Makes the files directly in downloadPath follow fileNodes, the server listing for that
        /// folder. A file whose mirror FILE_ID matches a node under another name is renamed to the
        /// server name. A file that matches a node by name but has no mirror id gets the server's
        /// id and times. An unchanged file the server no longer has goes to the recycle bin. A
        /// missing downloadPath returns "0" with nothing done.
        /// </summary>
        public String downloadFolder_MoveFile(string downloadPath, ref XmlNodeList fileNodes, string inUserId)
        {
            try
            {
                string[] fname;

                if (System.IO.Directory.Exists(downloadPath))
                {
                    fname = System.IO.Directory.GetFiles(downloadPath, "*.*");
                    for (int j = 0; j < fname.Length; j++)
                    {
                        // Files on the exclude list are left untouched and never compared with the
                        // server nodes.
                        if (isInExcludeList(fname[j], false)) continue; //Check ExceptionFile

                        bool isLocalMatch = false;
                        bool isOnServerFound = false;
                        // fid is the server file id the mirror linked to this path; it is "" for a
                        // file that was never linked.
                        string fid = getMirrorValue("FILE_ID", fname[j]);

                        string bRenameTo = "";
                        XmlNode currentChangeFileNode = null;

                        // isLocalMatch is not reset between nodes. Once any node's name equals the
                        // local name, it stays true for the rest of this file's scan, so a later
                        // id match is then treated as the same file rather than as a rename.
                        for (int i = 0; i <= fileNodes.Count - 1; i++)
                        {
                            bool isRawName = false;
                            if (fileNodes[i].SelectNodes("display").Count == 0) isRawName = true;

                            try
                            {
                                if (isRawName)
                                {
                                    // Raw nodes are compared on the plain file name. Display nodes
                                    // are compared on the Base64 encoding of the local name, so
                                    // the match depends on the encoded text being identical, case
                                    // included.
                                    if (fileNodes.Item(i).SelectNodes("rawfilename").Item(0).InnerText == System.IO.Path.GetFileName(fname[j])) //Filename Match
                                    {
                                        isLocalMatch = true;
                                    }
                                }
                                else
                                {
                                    if (fileNodes.Item(i).SelectNodes("display").Item(0).InnerText == Obsaza.Utility.SimpleBase64.Encode(System.IO.Path.GetFileName(fname[j]))) //Filename Match
                                    {
                                        isLocalMatch = true;
                                    }
                                }

                                // For the node that carries this file's id, a name not matched yet
                                // means the server renamed the file. The server name and the node
                                // are remembered for the rename or for marking the node dirty
                                // below.
                                if (fileNodes.Item(i).SelectNodes("id").Item(0).InnerText == fid) //Find server Node
                                {
                                    if (isLocalMatch == false) //Those File Not the same, need to created
                                    {
                                        if (isRawName)
                                        {
                                            bRenameTo = fileNodes.Item(i).SelectNodes("rawfilename").Item(0).InnerText;
                                        }
                                        else
                                        {
                                            bRenameTo = Obsaza.Utility.SimpleBase64.Decode(fileNodes.Item(i).SelectNodes("display").Item(0).InnerText);
                                        }

                                        currentChangeFileNode = fileNodes.Item(i);
                                    }
                                    isOnServerFound = true;//Server Have the file record
                                }

                                // The names match but the mirror has no id, so the local file is
                                // adopted as the server's file. The node's id, times and device
                                // are copied into the mirror instead of downloading anything.
                                if (isLocalMatch == true && fid == "") // IsLocalMatch and server not record
                                {
                                    string tmp = fileNodes.Item(i).SelectNodes("id").Item(0).InnerText;

                                    UInt32 fmodtime = 0;
                                    Int64 fsize = 0;
                                    string fdevice = "";

                                    // Raw nodes give the size from "size", the time from
                                    // attribute/x-timeforsynccheck and the device from
                                    // x-machinename. A missing device leaves "", and any other
                                    // failure resets only fmodtime to 0. Display nodes give the
                                    // size and lastmodifiedtime, each falling back to 0 on its
                                    // own.
                                    if (isRawName)
                                    {
                                        if (fileNodes.Item(i).SelectNodes("attribute") != null) //attribute node exists
                                        {
                                            try
                                            {
                                                XmlNodeList attributeNodes;
                                                attributeNodes = fileNodes.Item(i).SelectNodes("attribute"); //attribute node
                                                fsize = Convert.ToInt64(fileNodes.Item(i).SelectNodes("size").Item(0).InnerText);

                                                fmodtime = Convert.ToUInt32(attributeNodes.Item(0).SelectNodes("x-timeforsynccheck").Item(0).InnerText); //attribute node child;

                                                try
                                                {
                                                    fdevice = attributeNodes.Item(0).SelectNodes("x-machinename").Item(0).InnerText;
                                                }
                                                catch { }
                                            }
                                            catch(Exception ex)
                                            {
                                                fmodtime = 0;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        try
                                        {
                                            fsize = Convert.ToInt64(fileNodes.Item(i).SelectNodes("size").Item(0).InnerText);
                                        }
                                        catch
                                        {
                                            fsize = 0;
                                        }

                                        try
                                        {
                                            fmodtime = Convert.ToUInt32(fileNodes.Item(i).SelectNodes("lastmodifiedtime").Item(0).InnerText); //Get Last Modified Time
                                        }
                                        catch (Exception ex)
                                        {
                                            fmodtime = 0;
                                        }
                                    }
                                    debugLog("INFO", "copy server info into local mirror");

                                    string re1 = "", re2 = "", re3 = "", re4 = "", re5 = "";

                                    // FILE_LASTPROCESSINGTIME stores the current local time as
                                    // text, formatted with the current culture by
                                    // Convert.ToString.
                                    re1 = setMirrorValue("FILE_MODIFIEDTIME", fname[j], Convert.ToString(fmodtime));
                                    re2 = setMirrorValue("FILE_ID", fname[j], tmp);
                                    re3 = setMirrorValue("FILE_LASTPROCESSINGTIME", fname[j], Convert.ToString(DateTime.Now)); //Set Last Process Time (Local Time)
                                    re4 = setMirrorValue("FILE_DEVICE", fname[j], fdevice);

                                    FileInfo fi = new FileInfo(fname[j]);
                                    // Compares the local file with the server record by rounded
                                    // seconds since unix_start_time and by length. With fmodtime
                                    // 5000, a write 5000.4 s after the start rounds to 5000, and
                                    // with equal sizes PRESENTATION becomes "1". At 5000.6 s it
                                    // rounds to 5001, so "0" is stored.
                                    if (Math.Round((fi.LastWriteTimeUtc - unix_start_time).TotalSeconds) == fmodtime
                                        && fi.Length == fsize)
                                        re5 = changePresentation(fname[j], "1", false, true); //Make Sure Presentation is correct
                                    else
                                        re5 = changePresentation(fname[j], "0", false, true); //mirror already downloaded a file

                                    if (re1 == "" && re2 == "" && re3 == "" && re4 == "" && re5 == "")
                                    {
                                        //OK
                                        debugLog("INFO", "change local mirror info ok!");
                                    }
                                    else
                                    {
                                        string[] re = { re1, re2, re3, re4, re5 };
                                        if ((String.Concat(re)).IndexOf("PathTooLongException") >= 0)
                                        {
                                            debugLog("ERROR", "downloadFolder: upload file Error! PathTooLongException !" + fname[j]);
                                            updateProblemFileList(fname[j], "-30", 2);
                                        }
                                    }
                                    // The adopted file is fully handled, so the remaining nodes
                                    // are not examined.
                                    break;
                                }
                                else if (isOnServerFound == true && isLocalMatch == true) //Perfect Match
                                {
                                    break; //to next file no need to process
                                }
                            }
                            catch (PathTooLongException PathTooLongEx)
                            {
                                // A too-long path while handling one node is logged and listed,
                                // and the scan continues with the next node for the same file.
                                debugLog("ERROR", PathTooLongEx.Message);
                                debugLog("ERROR", "downloadFolder: upload file Error! PathTooLongException !" + fname[j]);
                                updateProblemFileList(fname[j], "-30", 2);
                            }
                        }

                        // The server has this file's id under another name, so the local file is
                        // renamed to the server name within the same directory.
                        if (isLocalMatch == false && isOnServerFound == true) //Sth Changed in server
                        {
                            try
                            {
                                // A name that is not a single path segment throws into the general
                                // catch below, which marks the node dirty instead of moving the
                                // file.
                                if (!IsSingleSegmentName(bRenameTo))
                                    throw new ArgumentException("Invalid file name: " + bRenameTo);
                                string fType = System.IO.Path.GetDirectoryName(fname[j]);
                                // Under Mono a move shows to the watcher as a delete of the old
                                // path (and a create), which is known as the scan's own this way.
                                nowLocalDeletePath = fname[j];
                                System.IO.File.Move(fname[j], fType + "\\" + bRenameTo); //Rename
                                Thread.Sleep(100);
                                nowLocalDeletePath = "";
                                // Nor does the watcher see the rename by which the mirror records
                                // follow the file (renameProcess), so the create would go up again.
                                renameProcess(fType + "\\" + bRenameTo, fname[j], false);
                            }
                            catch (PathTooLongException PathTooLongEx)
                            {
                                debugLog("ERROR", PathTooLongEx.Message);
                                debugLog("ERROR", "downloadFolder: upload file move file Error! PathTooLongException !" + fname[j]);
                                updateProblemFileList(fname[j], "-30", 2);
                            }
                            catch
                            {
                                // On any other failure, the node's name text is blanked in the
                                // caller's XmlNodeList. The name is only printed to the console,
                                // not written to debugLog.
                                string[] re = { "TRY TO Rename Fail: Mark Dirty (" , fname[j] , "==>\\" , bRenameTo,")" };
                                Console.WriteLine(String.Concat(re));
                                if (currentChangeFileNode.SelectNodes("display").Count == 0)
                                {
                                    currentChangeFileNode.SelectNodes("rawfilename").Item(0).InnerText = "";
                                }
                                else
                                {
                                    currentChangeFileNode.SelectNodes("display").Item(0).InnerText = "";
                                }
                            }
                        }
                        // Neither the name nor the id is known on the server, so the file is a
                        // candidate for deletion if it was not edited since the last sync.
                        if (isLocalMatch == false && isOnServerFound == false) //File Not Found, need to delete
                        {
                            FileInfo fi = new FileInfo(fname[j]);
                            UInt64 ltime1 = 0;
                            // Write time as whole seconds since unix_start_time. A write time
                            // earlier than unix_start_time gives a negative value that this
                            // conversion rejects with an exception, which ends the whole method
                            // through the outer catch with "UFi ERROR2:".
                            ltime1 = Convert.ToUInt64((fi.LastWriteTimeUtc - unix_start_time).TotalSeconds);
                            fi = null;

                            UInt64 ltime2 = 0;
                            try
                            {
                                // A mirror time that is missing or cannot be parsed becomes 0,
                                // which only equals a write time lying exactly at unix_start_time.
                                ltime2 = Convert.ToUInt64(getMirrorValue("FILE_MODIFIEDTIME", fname[j]));
                            }
                            catch
                            {
                                ltime2 = 0;
                            }

                            string notSync = (getMirrorValue("FILE_NOTSYNC", fname[j]));

                            // Equal times mean the file is unchanged since the mirror last
                            // recorded it. For example, mirror 5000 and local 5000 go on to the
                            // cloud check, while a local 5010 keeps the file so local edits are
                            // not lost.
                            if (ltime1 == ltime2)
                            {
                                try
                                {
                                    if (notSync != "DO_NOT_SYNC_THIS_FILE")
                                    {
                                        string fileIDtoCheck = fid;
                                        // Asks checkIfFileOrFolderInCloud about the file ("0"; the
                                        // folder scan passes "1"), passing the parent directory's
                                        // mirror FOLDER_ID. Only the result 2 leads to deletion,
                                        // and any other result keeps the file.
                                        if (checkIfFileOrFolderInCloud("0", fileIDtoCheck, false, getMirrorValue("FOLDER_ID", System.IO.Path.GetDirectoryName(fname[j])), inUserId) == 2) //check. can work
                                        {
                                            debugLog("INFO", "server has no this file, and local file not changed:" + fname[j]);
                                            // dropDeleteProcess stays true for the delete window.
                                            // It is cleared on the dropSyncFromServer return,
                                            // after the pause below, and by the general catch at
                                            // the end of this block.
                                            dropDeleteProcess = true;

                                            if (dropSyncFromServer)
                                            {
                                                dropDeleteProcess = false;
                                                return "UFi Pass dropSyncFromServer";
                                            }
                                            try
                                            {
                                                // The path and time are stored before deleting so
                                                // that the watcher's delete event for this path can
                                                // be recognised as the scan's own.
                                                nowLocalDeletePath = fname[j];
                                                nowLocalDeleteTime = DateTime.Now;
                                                debugLog("INFO", "delete local file:" + fname[j] );
                                                // The file goes to the recycle bin. Errors are
                                                // swallowed here, and the existence check after the
                                                // pause decides whether the delete counts.
                                                FileSystem.DeleteFile(fname[j], UIOption.OnlyErrorDialogs, RecycleOption.SendToRecycleBin);
                                                debugLog("INFO", "delete local file OK:" + fname[j] );
                                            }
                                            catch
                                            {
                                            }
                                            // Short pause between the delete and the existence
                                            // check; the watcher's delete event for this path comes
                                            // within it and is known as the scan's own.
                                            Thread.Sleep(100);
                                            nowLocalDeletePath = "";

                                            dropDeleteProcess = false;

                                            if (!System.IO.File.Exists(fname[j]))
                                            {
                                                debugLog("INFO", "delete local file ok:" + fname[j]);
                                                addHistory("delete:" + fname[j], "OK", false);
                                                string re1="", re2="", re3="", re4="", re5="", re6="", re7="", re8="";

                                                // Clears all eight mirror keys kept for the file, so
                                                // a file of the same name arriving later is treated
                                                // as new.
                                                re1 = setMirrorValue("FILE_ID", fname[j], "");
                                                re2 = setMirrorValue("PRESENTATION", fname[j], "");
                                                re3 = setMirrorValue("FILE_MODIFIEDTIME", fname[j], "");
                                                re4 = setMirrorValue("FILE_STAT", fname[j], "");
                                                re5 = setMirrorValue("FILE_STAT2", fname[j], "");
                                                re6 = setMirrorValue("FILE_DEVICE", fname[j], ""); //Extra
                                                re7 = setMirrorValue("FILE_LASTPROCESSINGTIME", fname[j], "");
                                                re8 = setMirrorValue("FILE_HEADVERSION", fname[j], "");
                                                if (re1 == "" && re2 == "" && re3 == "" && re4 == "" && re5 == "" && re6 == "" && re7 == "" && re8 == "")
                                                {
                                                    //OK
                                                }
                                                else
                                                {
                                                    string[] re = { re1, re2, re3, re4, re5, re6, re7, re8 };
                                                    if ((String.Concat(re)).IndexOf("PathTooLongException") >= 0)
                                                    {
                                                        debugLog("ERROR", "downloadFolder: delete local file setMirrorValue Error! PathTooLongException !" + fname[j]);
                                                        updateProblemFileList(fname[j], "-30", 2);
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                // The file still exists, so the failure is only
                                                // logged and the mirror records are kept.
                                                debugLog("ERROR", "delete local file fail:" + fname[j]);
                                            }
                                        }
                                        else
                                        {
                                            // The server still knows the file, so the local copy
                                            // is kept.
                                            debugLog("INFO", "server did have the file after folderbrowse");
                                        }
                                    }
                                }
                                catch (PathTooLongException PathTooLongEx)
                                {
                                    debugLog("ERROR", PathTooLongEx.Message);
                                    debugLog("ERROR", "downloadFolder: delete local file Error! PathTooLongException !" + fname[j]);
                                    updateProblemFileList(fname[j], "-30", 2);
                                }
                                catch { dropDeleteProcess = false; }
                            }
                        }
                    }
                }
            }
            catch (PathTooLongException PathTooLongEx)
            {
                // A too-long path escaping the per-file handling lists downloadPath itself with
                // code -30 and stops the scan of the remaining files.
                debugLog("ERROR", PathTooLongEx.Message);
                debugLog("ERROR", "downloadFolder_UploadFile: upload file Error! PathTooLongException !" );
                updateProblemFileList(downloadPath, "-30", 2);
                return "UFi ERROR1:" + PathTooLongEx.Message;
            }
            catch (Exception ex)
            {
                debugLog("ERROR", "downloadFolder_UploadFile: upload file Error." + ex.Message);
                return "UFi ERROR2:" + ex.Message;
            }

            return "0";
        }

        /// <summary>
        /// Does for the direct subdirectories of downloadPath what downloadFolder_MoveFile does for
        /// files. A folder whose mirror FOLDER_ID appears under another server name is renamed
        /// together with its mirror folder. A previously synced folder the server no longer lists
        /// goes to the recycle bin. It returns "0", "UFo Pass dropSyncFromServer", or "UFo
        /// ERROR1:"/"UFo ERROR2:" with a message.
        /// </summary>
        public String downloadFolder_MoveFolder(string downloadPath, ref XmlNodeList folderNodes, string inUserId)
        {
            try
            {
                string[] fname;
                if (System.IO.Directory.Exists(downloadPath))
                {
                    fname = System.IO.Directory.GetDirectories(downloadPath, "*");
                    for (int j = 0; j < fname.Length; j++)
                    {
                        if (isInExcludeList(fname[j], false)) continue; //Check ExceptionFile

                        bool isLocalMatch = false;
                        bool isOnServerFound = false;
                        bool isServerRenamed = false;
                        // fid is the server folder id the mirror linked to this path; it is "" for
                        // a folder that was never linked.
                        string fid = getMirrorValue("FOLDER_ID", fname[j]);

                        string bRenameTo = "";
                        XmlNode currentChangeFolderNode = null;

                        // Per node, an id match under a different name is a server rename and ends
                        // the scan at once. A name match counts as local unless the node has
                        // isorigdeleted "1", and only a counting match ends the scan. For example,
                        // local "A" linked to id 7, with node 7 named "B", renames to "B".
                        for (int i = 0; i <= folderNodes.Count - 1; i++)
                        {
                            bool isRawName = false;
                            if (folderNodes[i].SelectNodes("display").Count == 0)
                            {
                                isRawName = true;
                            }
                            string tmpDebugString = "";
                            string fname_Mapping = "";

                            if (isRawName)
                            {
                                // The name to compare is the raw folder name, or the decoded
                                // display name when the node has a display child.
                                fname_Mapping = folderNodes.Item(i).SelectNodes("rawfoldername").Item(0).InnerText;
                                tmpDebugString = "downloadFolder_MoveFolder newAPI:" + folderNodes.Item(i).SelectNodes("rawfoldername").Item(0).InnerText
                                + " ==> " + fname_Mapping;
                            }
                            else
                            {
                                fname_Mapping = (Obsaza.Utility.SimpleBase64.Decode(folderNodes.Item(i).SelectNodes("display").Item(0).InnerText));
                                tmpDebugString = "downloadFolder_MoveFolder not newAPI:" + folderNodes.Item(i).SelectNodes("display").Item(0).InnerText
                                + " ==> " + fname_Mapping;
                            }

                            if (folderNodes.Item(i).SelectNodes("id").Item(0).InnerText == fid) //Find same server folder
                            {
                                isOnServerFound = true;
                                if (fname_Mapping != System.IO.Path.GetFileName(fname[j]))
                                {
                                    debugLog("INFO", tmpDebugString);
                                    isServerRenamed = true;
                                    bRenameTo = fname_Mapping;
                                    currentChangeFolderNode = folderNodes.Item(i);
                                    break;
                                }
                            }
                            if (fname_Mapping == System.IO.Path.GetFileName(fname[j])) //FolderName match
                            {
                                isLocalMatch = true;
                                try
                                {
                                    // A name match on a node flagged isorigdeleted "1" does not
                                    // count, so the folder can still fall into the deletion
                                    // branch. A missing flag throws, the exception is swallowed,
                                    // and the match stands.
                                    if (folderNodes.Item(i).SelectNodes("isorigdeleted").Item(0).InnerText == "1")
                                    {
                                        isLocalMatch = false;
                                    }
                                }
                                catch (Exception ex2)
                                {
                                }
                                if (isLocalMatch == true)
                                    break;
                            }
                        }
                        if (isServerRenamed) //Sth Changed in server
                        {
                           debugLog("INFO", "downloadFolder_MoveFolder rename process");
                            try
                            {
                                if (!IsSingleSegmentName(bRenameTo))
                                    throw new ArgumentException("Invalid folder name: " + bRenameTo);
                                string fType = System.IO.Path.GetDirectoryName(fname[j]);

                                // nowServerMovePath and its time are set before the move so that
                                // watcher events for the new path can be recognised as coming from
                                // the server.
                                nowServerMovePath = fType + "\\" + bRenameTo;
                                nowServerMovePathTime = DateTime.Now;
                                debugLog("INFO", "downloadFolder_MoveFolder nowServerMovePath:" + nowServerMovePath);

                                // The folder is moved first and then its mirror folder, with both
                                // mirror paths derived by GetMirrorFolder. If GetMirrorFolder
                                // returns "", the second move throws after the first has already
                                // happened, and the general catch marks the node dirty.
                                System.IO.Directory.Move(fname[j], fType + "\\" + bRenameTo); //Rename

                                string localMirrorFolderPath = GetMirrorFolder(fname[j]);
                                string serverMirrorFolderPath = GetMirrorFolder(fType + "\\" + bRenameTo);
                                debugLog("INFO", "Move " + localMirrorFolderPath + " to " + serverMirrorFolderPath);

                                System.IO.Directory.Move(localMirrorFolderPath, serverMirrorFolderPath);
                            }
                            catch (PathTooLongException PathTooLongEx)
                            {
                                debugLog("ERROR", PathTooLongEx.Message);
                                debugLog("ERROR","downloadFolder: upload folder move folder Error! PathTooLongException !" + fname[j]);
                                updateProblemFileList(fname[j], "-30", 2);
                            }
                            catch
                            {
                                // As in the file pass, a failed rename blanks the node's name text
                                // in the caller's list and is only printed to the console.
                                Console.WriteLine("TRY TO Rename Fail: Mark Dirty (" + fname[j] + "==>\\" + bRenameTo + ")");
                                if (currentChangeFolderNode.SelectNodes("display").Count == 0)
                                {
                                    currentChangeFolderNode.SelectNodes("rawfoldername").Item(0).InnerText = "";
                                }
                                else
                                {
                                    currentChangeFolderNode.SelectNodes("display").Item(0).InnerText = "";
                                }
                            }
                        }
                        // No node renamed this folder and no node matched its name, so it may have
                        // been deleted on the server.
                        if (isServerRenamed == false && isLocalMatch == false) //Folder Not Found, need to delete
                        {
                            try
                            {
                                // Only folders synced before, with an id and PRESENTATION "1", are
                                // considered. New local folders, and folders whose PRESENTATION
                                // was cleared by the rename recovery in
                                // downloadFolder_downloadFolder, are left alone.
                                if (getMirrorValue("FOLDER_ID", fname[j]) != "" 
                                    && getMirrorValue("PRESENTATION", fname[j]) == "1") // is not new folder or mirror is deleted by user
                                {
                                    string fileIDtoCheck = fid;
                                    // Only the result 2 from the folder check ("1") leads to
                                    // deletion, and any other result keeps the folder.
                                    if (checkIfFileOrFolderInCloud("1", fileIDtoCheck, false, getMirrorValue("FOLDER_ID", System.IO.Path.GetDirectoryName(fname[j])), inUserId) == 2)
                                    {
                                        try
                                        {
                                            debugLog("INFO", "server has no this folder:" + fname[j]);
                                            dropDeleteProcess = true;
                                            if (dropSyncFromServer)
                                            {
                                                dropDeleteProcess = false;
                                                return "UFo Pass dropSyncFromServer";
                                            }
                                            try
                                            {
                                                nowLocalDeletePath = fname[j];
                                                nowLocalDeleteTime = DateTime.Now;
                                                debugLog("INFO", "delete local folder:" + fname[j]);
                                                // The whole directory goes to the recycle bin.
                                                // Errors are swallowed, and the existence check
                                                // after the pause decides the outcome.
                                                FileSystem.DeleteDirectory(fname[j], UIOption.OnlyErrorDialogs, RecycleOption.SendToRecycleBin);
                                                debugLog("INFO", "delete local folder OK:" + fname[j]);
                                            }
								            catch
							            	{
    							            }
                                            // The pause gives the watcher time to see the delete
                                            // while nowLocalDeletePath still names this folder;
                                            // the path is cleared afterwards.
                                            Thread.Sleep(100);
							            	nowLocalDeletePath = "";

                                            dropDeleteProcess = false;

                                            if (!System.IO.Directory.Exists(fname[j]))
                                            {
                                                debugLog("INFO", "delete folder:" + fname[j] + " OK");
                                                addHistory("delete folder:" + fname[j], "OK", false);

                                                string re1 = "", re2 = "";

                                                // After a confirmed delete, both mirror keys are
                                                // cleared and the folder's mirror directory is
                                                // removed with removeMirrorFolder.
                                                re1 = setMirrorValue("FOLDER_ID", fname[j], "");
                                                re2 = setMirrorValue("PRESENTATION", fname[j], "");
                                                if (re1 == "" && re2 == "")
                                                {
                                                    //OK
                                                }
                                                else
                                                {
                                                    if ((re1 + re2).IndexOf("PathTooLongException") >= 0)
                                                    {
                                                        debugLog("ERROR", "downloadFolder: upload folder delete folder Error! PathTooLongException !" + fname[j]);
                                                        updateProblemFileList(fname[j], "-30", 2);
                                                    }
                                                }

                                                removeMirrorFolder(fname[j]);
                                            }
                                            else
                                            {
                                                // The folder still exists, so the failure is logged
                                                // and its mirror records are kept.
                                                debugLog("ERROR", "delete folder fail:" + fname[j] + " OK");
                                            }

                                        }
                                        catch (PathTooLongException PathTooLongEx)
                                        {
                                            debugLog("ERROR", PathTooLongEx.Message);
                                            debugLog("ERROR", "downloadFolder: upload folder delete folder Error! PathTooLongException !" + fname[j]);
                                            updateProblemFileList(fname[j], "-30", 2);
                                        }
                                    }
                                    else
                                    {
                                        debugLog("INFO", "server did have the folder after folderbrowse");
                                    }
                                }
                            }
                            catch { dropDeleteProcess = false; }
                        }
                    }
                }
            }
            catch (PathTooLongException PathTooLongEx)
            {
                // A too-long path escaping the per-folder handling lists downloadPath itself with
                // code -30 and stops the scan of the remaining folders.
                debugLog("ERROR", PathTooLongEx.Message);
                debugLog("ERROR", "downloadFolder_UploadFolder: upload folder Error! PathTooLongException !" );
                updateProblemFileList(downloadPath, "-30", 2);
                return "UFo ERROR1:" + PathTooLongEx.Message;
            }
            catch (Exception ex)
            {
                debugLog("ERROR", "downloadFolder_UploadFolder: upload folder Error." + ex.Message);
                return "UFo ERROR2:" + ex.Message;
            }

            return "0";
        }

        /// <summary>
        /// True only for a non-empty name that is not "." or ".." and contains no backslash, slash
        /// or colon. For example, "a/b" and "C:" fail, while "..x" passes because only the exact
        /// dot names are rejected.
        /// </summary>
        private static bool IsSingleSegmentName(string name)
        {
            return !string.IsNullOrEmpty(name)
                && name != "." && name != ".."
                && name.IndexOfAny(new[] { '\\', '/', ':' }) < 0;
        }

        /// <summary>
        /// Maps a local path to its directory under mirrorFolderPath by flattening the path into
        /// one key. It returns "" on empty input, on an unset or "NOT_EXIST" PCFolderID, or on any
        /// error, so callers must expect "".
        /// </summary>
        private string GetMirrorFolder(String key)
        {
            // Each pair of backslashes is collapsed once, and then a single trailing backslash is
            // dropped. For example, "C:\Data\\Sub\" becomes "C:\Data\Sub".
            key = key.Replace("\\\\", "\\");

            if (key.EndsWith("\\")) key = key.Substring(0, key.Length - 1);

            string folder = "";

            if (String.IsNullOrEmpty(key.Trim()))
            {
                debugLog("INFO", "GetMirrorFolder error: key null");
                return "";
            }

            try
            {
                //get rid of special char.
                string tmpkey = key.Replace(":", "");

                // For keys longer than MaxReplaceKeyLength, the first ReplaceKeyPreFixLength
                // characters are lowercased with MirrorReplaceKeyDeCulture and encoded as UTF-16.
                // They are replaced by the decimal CRC32 of those bytes plus "_", followed by the
                // rest of the key. Prefixes differing only in case therefore map to the same
                // mirror folder.
                if (tmpkey.Length > MaxReplaceKeyLength)
                {
                    tmpkey = Convert.ToString(CRC32.CalcCRC32Byte(System.Text.Encoding.Unicode.GetBytes(tmpkey.Substring(0, ReplaceKeyPreFixLength).ToLower(MirrorReplaceKeyDeCulture)))) + "_" + tmpkey.Substring(ReplaceKeyPreFixLength);
                }

                // PCFolderID is tested only after the key is built, so an unset PC folder still
                // returns "" regardless of the key.
                if (PCFolderID == "" || PCFolderID == "NOT_EXIST") return "";

                // The colon-free key is appended as a relative path, so the mirror keeps the local
                // directory nesting beneath mirrorFolderPath.
                folder = mirrorFolderPath + @"\" + tmpkey ;
            }
            catch (PathTooLongException PathTooLongEx)
            {
                debugLog("ERROR", "GetMirrorFolder PathTooLongException Error:" + PathTooLongEx.Message);
                return "";
            }
            catch (Exception ex)
            {
                debugLog("ERROR", "GetMirrorFolder Error:" + ex.Message);
                return "";
            }
            return folder;
        }
        /// <summary>
        /// Asks the relay service to rename a file or folder and maps the reply to "0", "218" or
        /// "999". It returns "" without sending anything when there is no token or when the id is
        /// the main sync folder, so those two cases cannot be told apart by the caller.
        /// </summary>
        public String renameFolderFile(string type, string name, string currentID, bool isBackup, string inUserId)
        {
            if (tokenString == "")
            {
                return "";
            }

            // The default scrip value is stored in etagString itself, so later requests also send
            // it until something else replaces it.
            if (etagString == "")
            {
                etagString = "system.new";
            }

            //if it is the main sync folder, return nothing
            if (type == "FOLDER" && currentID.Trim() == mainSyncFolderID.Trim())
            {
                return "";
            }


            //1. wrap the message
            string postStr; //Request string
            string sendRes; //Respond string


            //if it is backupRenameOperation, include ComputerSeq
            string isBackupDataOut = "";
            // Backup renames carry ComputerSeq in an extra element. Other renames leave that
            // element out entirely.
            if (isBackup == true)
            {
                isBackupDataOut = "<computerseq>" + ComputerSeq + "</computerseq>";
            }


            if (string.IsNullOrEmpty(inUserId) || inUserId == userID)
            {

                // The request is built by string concatenation. Only the new name is Base64
                // encoded, and the token, scrip, user id and item id are inserted as they are.
                postStr = "<rename>" +
                    "<token>" + tokenString + "</token>" + "<scrip>" + etagString + "</scrip>" +
                    "<userid>" + userID + "</userid>" + isBackupDataOut +
                    "<id>" + currentID + "</id>" + "<display>" + Obsaza.Utility.SimpleBase64.Encode(name) + "</display>" +
                    "<isencrypted>0</isencrypted>" +
                    "<issharing>0</issharing>" +
                    "</rename>";

                if (type == "FOLDER")
                    sendRes = postData(SURL1.infoRelayURL + "/folder/rename/", postStr, isBackup);
                else
                    sendRes = postData(SURL1.infoRelayURL + "/file/rename/", postStr, isBackup);
            }
            else
            {
                // For another user's item, that user's id is sent with the group-aware flag, and
                // postData gets an extra true argument.
                postStr = "<rename>" +
                    "<token>" + tokenString + "</token>" + "<scrip>" + etagString + "</scrip>" +
                    "<userid>" + inUserId + "</userid>" + isBackupDataOut +
                    "<id>" + currentID + "</id>" + "<display>" + Obsaza.Utility.SimpleBase64.Encode(name) + "</display>" +
                    "<isencrypted>0</isencrypted>" +
                    "<issharing>0</issharing>"+
                    "<isgroupaware>1</isgroupaware>" +
                    "</rename>";


                if (type == "FOLDER")
                    sendRes = postData(SURL1.infoRelayURL + "/folder/rename/", postStr, isBackup,true);
                else
                    sendRes = postData(SURL1.infoRelayURL + "/file/rename/", postStr, isBackup,true);
            }

            // The reply is searched as text. Status 0 is tested first, then 218, and any other
            // reply, including one without a status, maps to "999".
            if (sendRes.IndexOf("<status>0</status>") != -1)
            {
                return "0";
            }
            else if (sendRes.IndexOf("<status>218</status>") != -1)
            {
                return "218";
            }
            else
            {
                return "999";
            }
        }
    }
}
