/*
 * Builds the client's picture of what is synced and uploads local changes. It walks local sync
 * folders, counts files and sizes into per-rule statistics, applies per-folder size and extension
 * limits, and uploads files with retries. It records per-path state in a mirror store and in
 * presentation values. scanSyncFolders drives the work under a lock: it resolves folder IDs and
 * then calls scanAFolder for the main sync folder and each special folder, and scanAFolder
 * recurses through uploadFolder. The shared fields lasterror, etagString and lastChangeSeq tie
 * these calls together. It also holds helpers that write registry status values, read WMI machine
 * identifiers, and build an HMAC-SHA1 authorization header.
 */
using System;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Windows.Forms;
using System.Threading;
using System.Collections;
using System.Security.Cryptography.X509Certificates;
using System.Xml;
using System.Diagnostics;
using System.Management;
using System.Globalization;
using System.Security.Principal;
using System.Security.AccessControl;
using System.Security;

namespace RalvoRio.Lorravel
{
    partial class BulkProcess
    {
        /// <summary>
        /// FileExtLimit -> +>txt:+>gif:+>doc(AllowExt), or ->txt:->gif:->doc(ExcludeExt)
        /// </summary>
        private bool IsFileExtCanSync(string FilePath, string FileExtLimit)
        {
            // Null or empty limits mean no extension rule, so every file passes. The check comes
            // before the FilePath test, so even a null path is allowed when there is no limit.
            if (String.IsNullOrEmpty(FileExtLimit))
            {
                return true;
            }
            else if (String.IsNullOrEmpty(FileExtLimit.Trim()))
            {
                // A limit made only of whitespace is treated the same as no limit.
                return true;
            }
            else if (String.IsNullOrEmpty(FilePath))
            {
                return false;
            }
            else
            {
                // The starting value depends only on the sign of the first entry. A leading "+>"
                // makes the list an allow-list, so unmatched extensions are refused. Anything else
                // makes it an exclude-list, so unmatched extensions pass.
                bool AllowFlag = true;          //預設
                string[] Exts = null;
                string[] Ext = null;

                try
                {
                    // For "+>txt:+>gif" the first Split('>') piece is "+", so AllowFlag starts
                    // false. For "->txt" the piece is "-", so it starts true. An entry such as
                    // "txt" with no '>' yields "txt" and also leaves AllowFlag true.
                    if (FileExtLimit.Split('>')[0] == "+")
                    {
                        AllowFlag = false;
                    }
                    else
                    {
                        AllowFlag = true;
                    }
                }
                catch
                {
                    debugLog("INFO", @"IsFileExtCanSync get type error! FileExtLimit:" + FileExtLimit);
                    return true;
                }
                string FileExt = "";
                try
                {
                    // LastIndexOf returns -1 when there is no dot, so the whole path becomes the
                    // extension. For "C:\a\report.PDF" the extension is "PDF".
                    FileExt = FilePath.Substring(FilePath.LastIndexOf(".") + 1);
                }
                catch 
                {
                    debugLog("INFO", @"IsFileExtCanSync get file ext error! FileExtLimit:" + FileExtLimit);
                    return true;
                }
                
                try
                {
                    // Each colon-separated entry is a sign and an extension joined by '>'.
                    // Matching ignores case and any dots, so "+>.TXT" matches "a.txt". The first
                    // matching entry decides and ends the loop.
                    Exts = FileExtLimit.Split(':');
                    foreach (String extval in Exts)
                    {
                        Ext = extval.Split('>');
                        try
                        {
                            // An entry without a '>' makes Ext[1] throw. The empty catch skips
                            // that entry, and the remaining entries are still tried.
                            if (FileExt.ToLower() == Ext[1].Replace(".", "").ToLower())
                            {
                                if (Ext[0] == "+")
                                {
                                    AllowFlag = true;
                                    break;
                                }
                                else
                                {
                                    AllowFlag = false;
                                    break;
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
                // Worked example: with "+>txt:+>gif", "pic.gif" returns true and "doc.pdf" returns
                // false. With "->exe", "setup.exe" returns false and "doc.pdf" returns true.
                return AllowFlag;
            }
        }

        /// <summary>
        /// scanAFolder
        /// </summary>
        public void scanAFolder(string uploadPath, string currentID, bool isBackup, bool computeStat, string inPrivilege, string inUserid, long FileSizeLimit, string FileExtLimit, bool checkPrivilege)
        {
            // Handles one path, which may be a file, a folder or neither. With computeStat true it
            // only counts and classifies files. Otherwise it uploads them with retries. For
            // folders it recurses into allowed subfolders through uploadFolder and then sets the
            // folder's presentation from the result.
            debugLog("INFO", "scanAFolder start.");
            // An empty server folder ID is only allowed in a statistics pass. An upload pass needs
            // a target folder, so it returns at once.
            if (currentID == "" & !computeStat) return;
            // All rights default to granted. They are narrowed only when a privilege string of at
            // least two characters belongs to a user other than this.userID.
            bool OwnerOpen = true;
            bool OwnerDel = true;
            bool OwnerDownload = true;
            bool OwnerViplink = true;
            bool WorkgroupOpen = true;
            bool WorkgroupDel = true;
            bool WorkgroupDownload = true;
            bool WorkgroupViplink = true;
            // The first hex digit of inPrivilege holds the owner rights and the second holds the
            // workgroup rights. Each is expanded to 4 bits in the order download, delete, open,
            // viplink.
            if (inPrivilege.Length > 1)
            {
                try
                {
                    if (inUserid.ToLower() == this.userID.ToLower())
                    {
                        //被 share的人自己的權限可能可以刪除，但是從owner來看就應該是無法刪除
                    }
                    else
                    { 
                        //Owner
                        string tempstr1 = Convert.ToString(Convert.ToInt64(inPrivilege.Substring(0, 1).ToUpper(), 16), 2);
                        // Convert.ToString(x, 2) drops leading zeros. For example "3" gives "11",
                        // which is padded to "0011" so the bit positions stay fixed. "A" gives
                        // "1010": download and open are granted, delete and viplink are not.
                        while (tempstr1.Length < 4) { tempstr1 = "0" + tempstr1; }
                        if (tempstr1.Substring(0, 1) == "0") OwnerDownload = false;
                        if (tempstr1.Substring(1, 1) == "0") OwnerDel = false;
                        if (tempstr1.Substring(2, 1) == "0") OwnerOpen = false;
                        if (tempstr1.Substring(3, 1) == "0") OwnerViplink = false;

                        string tempstr2 = Convert.ToString(Convert.ToInt64(inPrivilege.Substring(1, 1).ToUpper(), 16), 2);
                        while (tempstr2.Length < 4) { tempstr2 = "0" + tempstr2; }
                        if (tempstr2.Substring(0, 1) == "0") WorkgroupDownload = false;
                        if (tempstr2.Substring(1, 1) == "0") WorkgroupDel = false;
                        if (tempstr2.Substring(2, 1) == "0") WorkgroupOpen = false;
                        if (tempstr2.Substring(3, 1) == "0") WorkgroupViplink = false;
                    }
                }
                catch
                {
                    // A non-hex digit makes Convert.ToInt64 throw. Flags already cleared before
                    // the failure stay cleared, and the rest keep their granted default.
                    debugLog("INFO", "Scan a folder error in inPrivilege:" + inPrivilege + " Path:" + uploadPath);
                }
            }

            try
            {
                // A single file is handled only when the owner may open it; otherwise its
                // presentation becomes "-1". Paths in the exclude list are silently skipped.
                if (File.Exists(uploadPath))
                {
                    if (OwnerOpen)
                    {
                        if (!isInExcludeList(uploadPath, isBackup))
                        {
                            if (computeStat)
                            {
                                // Pauses 5 ms per file in statistics mode, so a pass over 10,000
                                // files spends at least 50 seconds sleeping.
                                System.Threading.Thread.Sleep(5); 
                                long fileSizeInt = 0;
                                try
                                {
                                    FileInfo tmpFileInfo = new FileInfo(uploadPath);
                                    // If the size can't be read, the file is still counted, with
                                    // size 0.
                                    fileSizeInt = tmpFileInfo.Length;
                                    tmpFileInfo = null;
                                }
                                catch (Exception e0)
                                {
                                    debugLog("INFO", "scanAFolder error(get fileSize):" + e0.Message + "   Path:" + uploadPath);
                                }
                    
                                // Each count goes both to the rule that owns the path and to the
                                // global bucket keyed by "".
                                addRuleStatValue(uploadPath, "TotalFiles", 1);
                                addRuleStatValue(uploadPath, "TotalSize", fileSizeInt);
                                addRuleStatValue("", "TotalFiles", 1);
                                addRuleStatValue("", "TotalSize", fileSizeInt);

                                // Marks the file as counted, so a later upload pass sees FILE_STAT
                                // set and doesn't add it to the totals twice.
                                setMirrorValue("FILE_STAT", uploadPath, "1");

                                // A limit of 0 or less disables the size check. Oversized files
                                // are logged as problem code "-221:<limit>", and their processed
                                // marker is cleared.
                                if (FileSizeLimit > 0)
                                {
                                    if (fileSizeInt > FileSizeLimit)
                                    {
                                        debugLog("INFO", "scanAFolder upload File pass(1), fileSize>" + FileSizeLimit + "   Path:" + uploadPath);
                                        updateProblemFileList(uploadPath, "-221:" + FileSizeLimit.ToString(), 1);
                                        setMirrorValue("FILE_STAT2", uploadPath, "");
                                        return;
                                    }
                                }
                                if (!IsFileExtCanSync(uploadPath, FileExtLimit))
                                {
                                    debugLog("INFO", "scanAFolder upload File pass(1), file Ext Limit(" + FileExtLimit + "), Path:" + uploadPath);
                                    updateProblemFileList(uploadPath, "-100", 1);
                                    setMirrorValue("FILE_STAT2", uploadPath, "");
                                    return;
                                }
                                // A presentation of "1" counts the file as processed. An empty
                                // presentation sets it to "0", except for a backup scan while
                                // PCFolderID is "-10000".
                                if (getPresentation(uploadPath) == "1")
                                {
                                    addRuleStatValue(uploadPath, "ProcessedFiles", 1);
                                    addRuleStatValue(uploadPath, "ProcessedSize", fileSizeInt);
                                    addRuleStatValue("", "ProcessedFiles", 1);
                                    addRuleStatValue("", "ProcessedSize", fileSizeInt);
                                    setMirrorValue("FILE_STAT2", uploadPath, "1");
                                }
                                else if (getPresentation(uploadPath) == "")
                                {
                                    setMirrorValue("FILE_STAT2", uploadPath, "");
                                    if (!(this.PCFolderID == "-10000" && isBackup))
                                    {
                                        setPresentation(uploadPath, "0", isBackup);
                                    }
                                }
                            }
                            else
                            {
                                // UpoadOK starts true. If the loop never runs (MaxConnRetryCount
                                // is 0 or multi_retry is false), or it exits on lasterror before
                                // any attempt, no failure is recorded.
                                uploadFile_Return tmpuploadFile_Return;
                                tmpuploadFile_Return.UpoadOK = true;
                                tmpuploadFile_Return.Status = -999;
                                int m = 0;
                                // lasterror is a shared field set elsewhere. It is checked before
                                // each attempt so a known server error ends the retries at once.
                                while (m < this.MaxConnRetryCount && multi_retry)
                                {
                                    // Code "224" is consumed here by clearing lasterror.
                                    // "NOT_EXIST" is left in place, so it also stops later retry
                                    // loops until something clears it.
                                    if (lasterror == "224")
                                    {
                                        m = 10; //停止retry
                                        lasterror = "";
                                        break;
                                    }
                                    if (lasterror == "NOT_EXIST")
                                    {
                                        m = 10; //停止retry
                                        break;
                                    }
                                    // For "218" the parent folder's mirror entry is dropped and
                                    // its presentation set to "0". In backup mode a missing PC
                                    // folder is also reported through PCFolderNotExist.
                                    if (lasterror == "218")
                                    {
                                        //folderID not found
                                        deleteMirror(FSIO_GetFItemParentFolderPath(uploadPath));
                                        setMirrorValue("PRESENTATION", FSIO_GetFItemParentFolderPath(uploadPath), "0");
                                        if (isBackup)
                                        {
                                            if (!CheckPCFolder())
                                            {
                                                PCFolderNotExist(); m = 10; break;
                                            }
                                        }
                                        m = 10; //停止retry
                                        break;
                                    }

                                    // Totals are only added when no statistics pass has already
                                    // marked this file in FILE_STAT.
                                    long fileSizeLong = getFileSize(uploadPath);
                                    if (getMirrorValue("FILE_STAT", uploadPath) == "")
                                    {
                                        addRuleStatValue(uploadPath, "TotalFiles", 1);
                                        addRuleStatValue(uploadPath, "TotalSize", fileSizeLong);
                                        addRuleStatValue("", "TotalFiles", 1);
                                        addRuleStatValue("", "TotalSize", fileSizeLong);
                                        setMirrorValue("FILE_STAT", uploadPath, "1");
                                    }

                                    // Unlike the statistics branch, a rejected file here does not
                                    // clear FILE_STAT2. The method returns without recording a
                                    // failed upload, because UpoadOK is still true.
                                    if (FileSizeLimit > 0)
                                    {
                                        if (fileSizeLong > FileSizeLimit)
                                        {
                                            debugLog("INFO", "scanAFolder upload File pass(2), fileSize>" + FileSizeLimit + "   Path:" + uploadPath);
                                            updateProblemFileList(uploadPath, "-221:" + FileSizeLimit.ToString(), 1);
                                            return;
                                        }
                                    }
                                    if (!IsFileExtCanSync(uploadPath, FileExtLimit))
                                    {
                                        debugLog("INFO", "scanAFolder upload File pass(2), file Ext Limit(" + FileExtLimit + "), Path:" + uploadPath);
                                        updateProblemFileList(uploadPath, "-100",1);
                                        return;
                                    }
  
                                    // Uploads into currentID.
                                    tmpuploadFile_Return = uploadFile(uploadPath, currentID, isBackup, false, true, false);
                                    // A stop request returns immediately and skips the failure
                                    // bookkeeping below, even after a failed attempt.
                                    if (isStopOpNow(isBackup))
                                    {
                                        return;
                                    }
                                    if (tmpuploadFile_Return.UpoadOK)
                                    {
                                        // FILE_STAT2 keeps a file from being added to the
                                        // processed totals more than once, for example when a
                                        // statistics pass already counted it.
                                        if (getMirrorValue("FILE_STAT2", uploadPath) == "")
                                        {
                                            addRuleStatValue(uploadPath, "ProcessedFiles", 1);
                                            addRuleStatValue(uploadPath, "ProcessedSize", fileSizeLong);
                                            addRuleStatValue("", "ProcessedFiles", 1);
                                            addRuleStatValue("", "ProcessedSize", fileSizeLong);
                                            setMirrorValue("FILE_STAT2", uploadPath, "1");
                                        }
                                        break;
                                    }
                                    else
                                    {
                                        debugLog("INFO", "Scan a folder upload file error! retry=" + Convert.ToString(m) + " " + uploadPath);
                                        // Each failed attempt waits 5 seconds. With
                                        // MaxConnRetryCount at 3, a file that always fails costs
                                        // about 15 seconds.
                                        System.Threading.Thread.Sleep(5 * 1000);
                                        m++;
                                    }
                                }
                                // On final failure, lastChangeSeq is cleared outside backup mode.
                                // The triggering path and all its parents get presentation "0",
                                // and a "Fail" history entry is written.
                                if (!tmpuploadFile_Return.UpoadOK)
                                {
                                    if (!isBackup)
                                    {
                                        lastChangeSeq = "";
                                    }
                                    SetAllParentPRESENTATION(this.triggerfullPath, "0");
                                    setMirrorValue("PRESENTATION", this.triggerfullPath, "0");
                                    addHistory("upload:" + uploadPath, "Fail", isBackup);
                                }
                            }
                        }
                    }
                    else
                    {
                        setPresentation(uploadPath, "-1", isBackup);
                    }
                }
                else if (Directory.Exists(uploadPath))
                {
                    // Maps each decoded subfolder name to its server privilege string. It stays
                    // empty unless checkPrivilege is set and the browse call succeeds.
                    Hashtable subFolderPrivileges = new Hashtable();
                    if (checkPrivilege)
                    {
                        string browseRequest = "";
                        string browseResponse = "";
                        // The browse is done as inUserid when one is given, otherwise as
                        // this.userID. The request carries the current token, the scrip value and
                        // showprivilege=1.
                        if (String.IsNullOrEmpty(inUserid))
                        {
                            browseRequest = "<browse><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid><folderid>" + currentID + "</folderid><language>" + userLanguage + "</language><showprivilege>1</showprivilege></browse>";
                        }
                        else
                        {
                            browseRequest = "<browse><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + inUserid + "</userid><folderid>" + currentID + "</folderid><language>" + userLanguage + "</language><showprivilege>1</showprivilege></browse>";
                        }
                        browseResponse = postData(SURL1.infoRelayURL + "/inforelay/browsefolder/", browseRequest, false);
                        // The reply is parsed only when it contains a literal
                        // "<status>0</status>".
                        if (browseResponse.IndexOf("<status>0</status>") != -1)
                        {
                            XmlDocument browseDoc = new XmlDocument();
                            // With a null resolver, no external entities or DTDs are fetched while
                            // the reply is loaded.
                            browseDoc.XmlResolver = null;
                            XmlNodeList folderNodes = null;
                            try
                            {
                                browseDoc.LoadXml(browseResponse);
                                XmlNodeList browseNodes = browseDoc.SelectNodes("browse");
                                browseDoc = null;
                                // The scrip value returned replaces the shared etagString, so
                                // later requests send the newest value.
                                etagString = browseNodes.Item(0).SelectNodes("scrip").Item(0).InnerText;
                                folderNodes = browseNodes.Item(0).SelectNodes("folder");
                            }
                            catch (Exception ex)
                            {
                                debugLog("ERROR", "Scan a folder checkPrivilege: browsefolder Error." + ex.Message);
                                if (ShowAllLog)
                                    debugLog("INFO", "Scan a folder checkPrivilege browsefolder XML:" + browseResponse);
                            }
                            try
                            {
                                // If parsing failed, folderNodes is still null. The foreach then
                                // throws into the outer empty catch, and the privilege map stays
                                // empty.
                                foreach (XmlNode folderNode in folderNodes)
                                {
                                    try
                                    {
                                        string rawFileName = "";
                                        rawFileName = folderNode.SelectNodes("rawfilename")[0].InnerText;
                                        string folderName = Obsaza.Utility.SimpleBase64.Decode(rawFileName);
                                        // A folder node without a privilege element inherits
                                        // inPrivilege.
                                        string folderPrivilege = inPrivilege;
                                        try
                                        {
                                            folderPrivilege = folderNode.SelectNodes("privilege")[0].InnerText;
                                        }
                                        catch
                                        {
                                        }
                                        // Hashtable.Add throws on a duplicate name. The inner
                                        // catch drops it, so the first entry for a name is kept.
                                        subFolderPrivileges.Add(folderName, folderPrivilege);
                                    }
                                    catch
                                    {
                                    }
                                }
                            }
                            catch
                            {
                            }
                        }
                    }

                    // Stores the folder's server ID in the mirror only the first time, so a stored
                    // ID is never overwritten here.
                    if (getMirrorValue("FOLDER_ID", uploadPath) == "")
                    { 
                        setMirrorValue("FOLDER_ID", uploadPath, currentID);
                    }
                    string[] Nodelist;
                    string[] Nodelist1;
                    int m;
                    bool allSynced;
                    allSynced = true;
                    // Contents are scanned when the owner may either open or download. Otherwise
                    // the folder's presentation becomes "-1".
                    if (OwnerOpen | OwnerDownload)
                    {
                        Nodelist = Directory.GetFiles(uploadPath, "*.*");
                        Nodelist1 = Directory.GetDirectories(uploadPath, "*");
                        //folder Presentation
                        if (getPresentation(uploadPath) == "")
                        {
                            // A folder with no presentation yet starts at "0" when it has any
                            // files or subfolders, and at "1" when it is empty. Backup scans with
                            // PCFolderID "-10000" are skipped.
                            if (!(this.PCFolderID == "-10000" && isBackup))
                            {
                                if (Nodelist.Length > 0 || Nodelist1.Length > 0)
                                {
                                    setPresentation(uploadPath, "0", isBackup);
                                }
                                else
                                {
                                    setPresentation(uploadPath, "1", isBackup);
                                }
                            }
                        }

                        // Per-file handling mirrors the single-file branch. The difference is that
                        // a rejected or failed file moves on to the next file instead of
                        // returning.
                        for (m = 0; m < Nodelist.Length; m++)
                        {
                            if (!isInExcludeList(Nodelist[m], isBackup))
                            {
                                if (computeStat)
                                {
                                    System.Threading.Thread.Sleep(5); 
                                    long fileSizeInt=0;
                                    try
                                    {
                                        FileInfo tmpFileInfo = new FileInfo(Nodelist[m]);
                                        fileSizeInt = tmpFileInfo.Length;
                                        tmpFileInfo = null;
                                    }
                                    catch (Exception e0)
                                    {
                                        debugLog("INFO", "Scan a folder error(get fileSize 1):" + e0.Message + "   Path:" + uploadPath);
                                    }

                                    addRuleStatValue(Nodelist[m], "TotalFiles", 1);
                                    addRuleStatValue(Nodelist[m], "TotalSize", fileSizeInt);
                                    addRuleStatValue("", "TotalFiles", 1);
                                    addRuleStatValue("", "TotalSize", fileSizeInt);
                                    setMirrorValue("FILE_STAT", Nodelist[m], "1");


                                    // Size is checked before extension, so an oversized file with
                                    // a banned extension gets only the "-221" problem entry.
                                    bool withinLimits = true;
                                    if (FileSizeLimit > 0 && fileSizeInt > FileSizeLimit)
                                    {
                                        debugLog("INFO", "scanAFolder upload File(from folder) pass(3), fileSize>" + FileSizeLimit + "   Path:" + uploadPath);
                                        updateProblemFileList(Nodelist[m], "-221:" + FileSizeLimit.ToString(), 1);
                                        setMirrorValue("FILE_STAT2", Nodelist[m], "");
                                        withinLimits = false;
                                    }
                                    else if (!IsFileExtCanSync(Nodelist[m], FileExtLimit))
                                    {
                                        debugLog("INFO", "scanAFolder upload File(from folder) pass(3), file Ext Limit(" + FileExtLimit + "), Path:" + uploadPath);
                                        updateProblemFileList(Nodelist[m], "-100", 1);
                                        setMirrorValue("FILE_STAT2", Nodelist[m], "");
                                        withinLimits = false;
                                    }
                                    if (withinLimits)
                                    { 
                                        // Same classification as the single-file branch: "1"
                                        // counts as processed, and an empty presentation becomes
                                        // "0".
                                        if (getPresentation(Nodelist[m]) == "1")
                                        {
                                            addRuleStatValue(Nodelist[m], "ProcessedFiles", 1);
                                            addRuleStatValue(Nodelist[m], "ProcessedSize", fileSizeInt);
                                            addRuleStatValue("", "ProcessedFiles", 1);
                                            addRuleStatValue("", "ProcessedSize", fileSizeInt);
                                            setMirrorValue("FILE_STAT2", Nodelist[m], "1");
                                        }
                                        else if (getPresentation(Nodelist[m]) == "")
                                        {
                                            setPresentation(Nodelist[m], "0", isBackup);
                                            setMirrorValue("FILE_STAT2", Nodelist[m], "");
                                        }
                                    }
                                }
                                else
                                {
                                    System.Threading.Thread.Sleep(1);
                                    uploadFile_Return tmpuploadFile_Return;
                                    tmpuploadFile_Return.UpoadOK = true;
                                    tmpuploadFile_Return.Status = -999;
                                    // k is a separate retry counter per file. The outer m still
                                    // indexes Nodelist.
                                    int k = 0;
                                    while (k < this.MaxConnRetryCount && multi_retry)
                                    {
                                        if (lasterror == "224")
                                        {
                                            k = 10; //停止retry
                                            lasterror = "";
                                            break;
                                        }
                                        if (lasterror == "NOT_EXIST")
                                        {
                                            k = 10; //停止retry
                                            break;
                                        }
                                        if (lasterror == "218")
                                        {
                                            //folderID not found
                                            deleteMirror(FSIO_GetFItemParentFolderPath(uploadPath));
                                            setMirrorValue("PRESENTATION", FSIO_GetFItemParentFolderPath(uploadPath), "0");
                                            // Setting k to 9 has no effect on retrying, because
                                            // the break that follows ends the loop for this file
                                            // anyway.
                                            k = 9;
                                            if (isBackup)
                                            {
                                                if (!CheckPCFolder())
                                                {
                                                    PCFolderNotExist(); k = 10; break;
                                                }
                                            }
                                            break;
                                        }

                                        long fileSizeLong = getFileSize(Nodelist[m]);
                                        if (getMirrorValue("FILE_STAT", Nodelist[m]) == "")
                                        {
                                            addRuleStatValue(Nodelist[m], "TotalFiles", 1);
                                            addRuleStatValue(Nodelist[m], "TotalSize", fileSizeLong);
                                            addRuleStatValue("", "TotalFiles", 1);
                                            addRuleStatValue("", "TotalSize", fileSizeLong);
                                            setMirrorValue("FILE_STAT", Nodelist[m], "1");
                                        }

                                        if (FileSizeLimit > 0)
                                        {
                                            if (fileSizeLong > FileSizeLimit)
                                            {
                                                debugLog("INFO", "scanAFolder upload File(from folder) pass(4), fileSize>" + FileSizeLimit + "   Path:" + uploadPath);
                                                updateProblemFileList(Nodelist[m], "-221:" + FileSizeLimit.ToString(),1);
                                                // This skips only this file, so the remaining files
                                                // and the sub-folders of this directory are still
                                                // scanned in this pass.
                                                break;
                                            }
                                        }
                                        // A banned extension also leaves this file's retry loop
                                        // without an upload. The file is recorded only in the
                                        // problem list.
                                        if (!IsFileExtCanSync(Nodelist[m], FileExtLimit))
                                        {
                                            debugLog("INFO", "scanAFolder upload File(from folder) pass(4), fileSize>" + FileSizeLimit + "   Path:" + uploadPath);
                                            updateProblemFileList(Nodelist[m], "-100", 1);
                                            break;
                                        }


                                        // The fifth argument is true only for the last entry of
                                        // Nodelist. For 3 files it is true only when m is 2.
                                        tmpuploadFile_Return = uploadFile(Nodelist[m], currentID, isBackup, computeStat, ((Nodelist.Length == (m + 1))), false);
                                        if (isStopOpNow(isBackup))
                                        {
                                            return;
                                        }

                                        if (tmpuploadFile_Return.UpoadOK)
                                        {
                                            if (getMirrorValue("FILE_STAT2", Nodelist[m]) == "")
                                            {
                                                addRuleStatValue(Nodelist[m], "ProcessedFiles", 1);
                                                addRuleStatValue(Nodelist[m], "ProcessedSize", fileSizeLong);
                                                addRuleStatValue("", "ProcessedFiles", 1);
                                                addRuleStatValue("", "ProcessedSize", fileSizeLong);
                                                setMirrorValue("FILE_STAT2", Nodelist[m], "1");
                                            }
                                            break;
                                        }
                                        else
                                        {
                                            debugLog("INFO", "Scan a folder upload file error! retry=" + Convert.ToString(k) + " " + Nodelist[m]);
                                            System.Threading.Thread.Sleep(5 * 1000);
                                            k++;
                                        }
                                    }
                                    // Any failed file marks the folder as not fully synced, and
                                    // that later sets its presentation to "0".
                                    if (!tmpuploadFile_Return.UpoadOK)
                                    {
                                        if (!isBackup)
                                        {
                                            lastChangeSeq = "";
                                        }
                                        allSynced = false;
                                        SetAllParentPRESENTATION(this.triggerfullPath, "0");
                                        setMirrorValue("PRESENTATION", this.triggerfullPath, "0");
                                        addHistory("upload:" + Nodelist[m], "Fail", isBackup);
                                    }
                                }
                            }
                        }

                        //scan sub folder
                        string tempCheckString = "scanAFolder Pass UnSync Folder, folder:";
                        // Collects the names of skipped subfolders for one log line. It is written
                        // only when ShowAllLog is set and at least one name was appended.
                        StringBuilder sb = new StringBuilder(tempCheckString);
                        for (m = 0; m < Nodelist1.Length; m++)
                        {
                            if (!isInExcludeList(Nodelist1[m], isBackup))
                            {
                                // Without a privilege map, every subfolder that isn't excluded is
                                // eligible.
                                string subPrivilege = inPrivilege;
                                bool tempByPass = true;
                                if (subFolderPrivileges.Count > 0)
                                {
                                    try
                                    {
                                        // The lookup key is the last path segment.
                                        // "C:\Data\Photos\" becomes "Photos". Hashtable compares
                                        // strings case-sensitively, so the name must match the
                                        // decoded server name exactly.
                                        string TempWorkPath = Nodelist1[m];
                                        if (TempWorkPath.EndsWith("\\"))
                                        {
                                            TempWorkPath = TempWorkPath.Substring(0, TempWorkPath.Length - 1);
                                        }
                                        TempWorkPath = TempWorkPath.Substring(TempWorkPath.LastIndexOf("\\") + 1);
                                        // A name missing from the map returns null, and Substring
                                        // then throws. The empty catch leaves tempByPass true, so
                                        // the folder is still scanned.
                                        subPrivilege = (string)subFolderPrivileges[TempWorkPath];
                                        // A leading "0" or "4" (binary 0000 or 0100) means the
                                        // owner has neither download nor open rights, so the
                                        // subfolder is not scanned.
                                        if (subPrivilege.Substring(0, 1) == "0" | subPrivilege.Substring(0, 1) == "4")
                                        {
                                            tempByPass = false;
                                        }
                                    }
                                    catch
                                    {
                                    }
                                }

                                bool tempSyncRule = false;
                                string tmpFolderName = Path.GetFileName(Nodelist1[m]);
                                if (SelectiveSyncRule != null)
                                {
                                    if (currentID == this.mainSyncFolderID)
                                    {
                                        // Selective-sync rules apply only to direct children of
                                        // the main sync folder, and team rules only to direct
                                        // children of the team folder. Keys are compared in lower
                                        // case.
                                        if (SelectiveSyncRule.ContainsKey(tmpFolderName.ToLower(CultureInfo.CurrentCulture)))
                                        {
                                            tempSyncRule = true;
                                            sb.Append(tmpFolderName);
                                            sb.Append(",");
                                        }
                                    }
                                }
                                if (SelectiveTeamRule != null)
                                { 
                                    if (currentID == this.TeamFolderID)
                                    {
                                        if (SelectiveTeamRule.ContainsKey(tmpFolderName.ToLower(CultureInfo.CurrentCulture)))
                                        {
                                            tempSyncRule = true;
                                            sb.Append("(Team)" + tmpFolderName);
                                            sb.Append(",");
                                        }
                                    }
                                }
                                if (specialFolderListCount > 0)
                                {
                                    for (int k = 0; k < specialFolderListCount; k++)
                                    {
                                        if (currentID == specialFolderIDList[k])
                                        {
                                            // Each unsync list is a colon-delimited string. For
                                            // ":photos:music:", a folder named "Music" matches on
                                            // ":music:".
                                            if (specialFolderUnSyncList[k].IndexOf(":" + tmpFolderName.ToLower(CultureInfo.CurrentCulture) + ":") >=0)
                                            {
                                                sb.Append("(Business)" + tmpFolderName);
                                                sb.Append(",");
                                                tempSyncRule = true;
                                                break;
                                            }
                                        }
                                    }
                                }

                                // Skipped folders are not counted against allSynced. A scanned
                                // folder counts only by its own uploadFolder result.
                                if (!tempSyncRule && tempByPass)
                                {
                                    bool subFolderSynced = uploadFolder(Nodelist1[m], currentID, isBackup, computeStat, false, true, FileSizeLimit, FileExtLimit);
                                    if (!subFolderSynced)
                                        allSynced = false;
                                }
                            }
                        }
                        if (ShowAllLog)
                            if (sb.ToString() != tempCheckString)
                                debugLog("INFO", sb.ToString());
                        sb = null;

                        // After an upload pass the folder's presentation becomes "1" only if every
                        // file and scanned subfolder succeeded. A statistics pass leaves it
                        // unchanged.
                        if (!computeStat)
                        {
                            if (!(this.PCFolderID == "-10000" && isBackup))
                            {
                                if (allSynced)
                                    setPresentation(uploadPath, "1", true);
                                else
                                    setPresentation(uploadPath, "0", true);
                            }
                        }
                    }
                    else
                    {
                        setPresentation(uploadPath, "-1", isBackup);
                    }
                }
                else
                {
                    //it's nither...
                    setPresentation(uploadPath, "-1", isBackup);
                }
            }
            catch (Exception e)
            {
                // Any unexpected error, such as a directory listing that fails, ends the scan of
                // this path. It is logged, and the caller still continues.
                debugLog("ERROR", "Scan a folder error, message = " + e.Message + ", stack trace = " + e.StackTrace);
            }
        }


        //---------------------------------------------------------------------------------
        private void setGetStat(string status)
        {
            // Stores the status string as "GetStat" under the current user's per-user backup
            // settings key.
            Microsoft.Win32.RegistryKey _key;
            // With no userID there is no per-user key to write, so the call does nothing.
            if (!String.IsNullOrEmpty(this.userID))
            {
                try
                {
                    _key = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                    _key.SetValue("GetStat", status);
                    _key.Close();
                }
                catch (Exception ex)
                {
                    // A key that can't be opened makes SetValue throw. The error is only logged.
                    debugLog("ERROR", "setGetStat error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
                }
            }
            _key = null;
        }

        //---------------------------------------------------------------------------------
        private void setToolTip(string msg)
        {
            // Stores the message as the "Smsg" value under the product's current-user registry
            // key. Failures are only logged.
            Microsoft.Win32.RegistryKey _key;
            try
            {
                _key = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                _key.SetValue("Smsg", msg);
                _key.Close();
            }
            catch (Exception ex)
            {
                debugLog("ERROR", "setToolTip error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
            }
            _key = null;
        }
        /// <summary>
        /// scanSyncFolders
        /// </summary>
        public void scanSyncFolders(bool clearRegProblemFiles)
        {
            // Runs a full upload scan: first the main sync folder, then each special folder in
            // list order. SyncScanStatus is held at "1" for the whole run. Because it locks
            // locker1, only one scan runs at a time on this object.
            debugLog("INFO", "scanSyncFolders start !!");
            lock (locker1)  // Note: Wrapping "getCurrentFolderID" caused bug on bulk. Becareful when to add this!
            {
                setStatus("SyncScanStatus", "1");
                string temp; int m;
                // When requested, problem files of kind 1 are cleared first, so only problems
                // found in this scan remain.
                if (clearRegProblemFiles)
                    deleteProblemFiles(1);
                //sync folder
                if (!String.IsNullOrEmpty(mainSyncFolder) & !String.IsNullOrEmpty(mainSyncFolderPath))
                {
                    // A missing local folder is reported as a bubble message, and the special
                    // folders are still scanned.
                    if (!Directory.Exists(mainSyncFolderPath))
                    {
                        debugLog("INFO", "Folder not found mainSyncFolderPath:" + mainSyncFolderPath);
                        debugLog("INFO", "Folder not found mainSyncFolder:" + mainSyncFolder);
                        sendBubbleMessage(this.MSG6.Replace("%value%", mainSyncFolderPath));
                    }
                    else
                    {
                        debugLog("INFO", "Scan a folder start:" + mainSyncFolderPath);
                        // An empty ID is looked up on the server. Only a numeric reply is stored
                        // and used to set the change sequence.
                        if (mainSyncFolderID == "")
                        {
                            debugLog("INFO", "mainSyncFolderID = null");
                            temp = getMySyncFolderID();
                            debugLog("INFO", "get mainSyncFolderID = " + temp);
                            if (IsNumeric(temp))
                            {
                                mainSyncFolderID = temp;
                                setChangeSeq(mainSyncFolderID, mainSyncFolder);
                            }
                        }

                        // The main folder is scanned with full rights ("FF"), as this.userID, with
                        // no size or extension limits and no per-subfolder privilege check.
                        scanAFolder(mainSyncFolderPath, mainSyncFolderID, false, false, "FF", this.userID, 0, "",false);

                        debugLog("INFO", "Scan a folder complete:" + mainSyncFolderPath);
                    }
                }
                for (m = 0; m < specialFolderListCount; m++)
                {
                    debugLog("INFO", "Scan a special folder start:" + specialFolderLocalPathList[m]);
                    // A special folder's ID is fetched once. A "NETWORK_ERROR" reply or any
                    // non-numeric reply leaves it empty, so the folder is skipped and retried on
                    // the next scan.
                    if (specialFolderIDList[m] == "")
                    {
                        temp = getCurrentFolderID(specialFolderDisplayList[m], "-5", false, specialFolderUserIDList[m]);
                        if (temp != "NETWORK_ERROR")
                        {
                            if (IsNumeric(temp))
                            {
                                specialFolderIDList[m] = temp;
                                debugLog("INFO", @"Get special sync folder id:" + specialFolderDisplayList[m] + ", setChangeSeq !");
                                setChangeSeq(specialFolderIDList[m], specialFolderDisplayList[m]);
                            }
                        }
                    }
                    if (IsNumeric(specialFolderIDList[m]))
                    {
                        // Special folders use their own privilege string, owner user ID, size
                        // limit and extension limit. checkPrivilege is true, so subfolder rights
                        // are read from the server.
                        scanAFolder(specialFolderLocalPathList[m], specialFolderIDList[m], false, false, specialFolderPrivilegeList[m], specialFolderUserIDList[m], specialFolderFileSizeLimitList[m],specialFolderExtList[m],true);
                        debugLog("INFO", "Scan a folder complete:" + specialFolderLocalPathList[m]);
                    }
                    else
                    {
                        debugLog("INFO", "Scan a folder not complete,ID null:" + specialFolderLocalPathList[m]);
                    }
                }
                // The status is reset and both "LastSyncScanTime" and "LastSyncTime" are set after
                // every run, including one where folders were missing or skipped.
                setStatus("SyncScanStatus", "0");
                setLastProcessingTime("LastSyncScanTime");
                setLastProcessingTime("LastSyncTime");
            }
        }

        /// <summary>
        /// get Manufacturer
        /// </summary>
        private string GetManufacturer()
        {
            // Reads Manufacturer from every Win32_ComputerSystem instance. The last one wins, and
            // any failure, including a null value, returns "unknow".
            try
            {
                string strMac = "";
                if (strMac == "")
                {
                    //create ManagementClass object						
                    ManagementClass mc;
                    mc = new ManagementClass("Win32_ComputerSystem");

                    // create ManagementObjectCollection to loop over
                    ManagementObjectCollection moc;
                    moc = mc.GetInstances();

                    foreach (ManagementObject mo in moc)
                    {
                        strMac = mo.Properties["Manufacturer"].Value.ToString();
                    }

                    //collection destructors 
                    moc = null;
                    mc = null;
                }

                return strMac;
            }
            catch
            {
                return "unknow";
            }
            finally
            {
            }
        }



        /// <summary>
        /// get ProductName
        /// </summary>
        private string GetProductName()
        {
            try
            {
                // Same query as GetManufacturer, but it returns the Model property. With no
                // instances it returns "".
                string strMac = "";
                if (strMac == "")
                {
                    //create ManagementClass object						
                    ManagementClass mc;
                    mc = new ManagementClass("Win32_ComputerSystem");

                    // create ManagementObjectCollection to loop over
                    ManagementObjectCollection moc;
                    moc = mc.GetInstances();

                    foreach (ManagementObject mo in moc)
                    {
                        strMac = mo.Properties["Model"].Value.ToString();
                    }

                    //collection destructors 
                    moc = null;
                    mc = null;
                }

                return strMac;
            }
            catch
            {
                return "unknow";
            }
            finally
            {
            }
        }

        /// <summary>
        /// get MAC address
        /// </summary>
        private string GetMacAddress()
        {
            try
            {
                // Returns the MAC of the first adapter whose Description contains "10/100" or
                // "Ethernet", with the colons removed: "AA:BB:CC:DD:EE:FF" becomes "AABBCCDDEEFF".
                string strMac = "";
                string strDesc;
                //create ManagementClass object						
                ManagementClass mc;
                mc = new ManagementClass("Win32_NetworkAdapter");

                // create ManagementObjectCollection to loop over
                ManagementObjectCollection moc;
                moc = mc.GetInstances();

                {
                    foreach (ManagementObject mo in moc)
                    {
                        strDesc = mo.Properties["Description"].Value.ToString();

                        // IndexOf > 0 needs the text to start after the first character, so a
                        // description that begins with "Ethernet" doesn't match. An adapter with a
                        // null Description or MACAddress throws, and the method returns "unknow".
                        if (strDesc.IndexOf("10/100") > 0 || strDesc.IndexOf("Ethernet") > 0)
                        {
                            strMac = mo.Properties["MACAddress"].Value.ToString();
                            strMac = strMac.Replace(":", "");
                            break;
                        }


                    }
                }
                //collection destructors 
                moc = null;
                mc = null;

                // If no adapter matches, the result is "".
                return strMac;
            }
            catch
            {
                return "unknow";
            }
            finally
            {
            }
        }


        /// <summary>
        /// get MachineID address
        /// </summary>
        private string GetMachineID()
        {
            try
            {
                // Returns IdentifyingNumber from the last Win32_ComputerSystemProduct instance, or
                // "unknow" on any failure.
                string strMac = "";
                // create ManagementClass object
                ManagementClass mc = new ManagementClass("Win32_ComputerSystemProduct");

                // create ManagementObjectCollection to loop over
                ManagementObjectCollection moc = mc.GetInstances();

                foreach (ManagementObject mo in moc)
                {
                    strMac = mo.Properties["IdentifyingNumber"].Value.ToString();
                }

                //collection destructors 
                moc = null;
                mc = null;
                return strMac;
            }
            catch
            {
                return "unknow";
            }
            finally
            {
            }
        }


        /// <summary>
        /// 取得UUID
        /// </summary>
        private string GetUUID()
        {
            try
            {
                // Reads the UUID property of the last Win32_ComputerSystemProduct instance, then
                // reorders it as below.
                string strMac = "";
                // create ManagementClass object
                ManagementClass mc = new ManagementClass("Win32_ComputerSystemProduct");

                // create ManagementObjectCollection to loop over
                ManagementObjectCollection moc = mc.GetInstances();

                foreach (ManagementObject mo in moc)
                {
                    strMac = mo.Properties["UUID"].Value.ToString();
                }

                string[] strMacArray = null;

                int i = 0;
                int j = 0;

                strMacArray = strMac.Split('-');


                strMac = "";

                // Reverses the byte pairs in every dash-separated group except the last.
                // "00112233-4455-6677-8899-AABBCCDDEEFF" becomes
                // "33221100-5544-7766-9988-AABBCCDDEEFF". A UUID without dashes comes back
                // unchanged.
                for (i = 0; i <= strMacArray.Length - 2; i++)
                {
                    for (j = 1; j <= strMacArray[i].Length / 2; j++)
                    {
                        strMac += strMacArray[i].Substring(strMacArray[i].Length - j * 2, 2);

                    }
                    strMac += "-";

                }
                strMac += strMacArray[strMacArray.Length - 1];

                //collection destructors 
                moc = null;
                mc = null;

                return strMac;
            }
            catch
            {
                return "unknow";
            }
            finally
            {
            }
        }



        /// <summary>
        /// 取得gen special folder 的上傳UserID
        /// </summary>
        private string GetspecialFolderUerId(string folderPath)
        {
            // Picks the owner user ID for uploads under folderPath. It defaults to this.userID,
            // and when several special folder paths match, the last match in the list wins.
            string useridToUpload = this.userID;
            for (int i = 0; i < this.specialFolderListCount; i++)
            {
                try
                {
                    // The match is a case-insensitive plain string prefix test on the local path.
                    if (folderPath.ToLower(CultureInfo.CurrentCulture).StartsWith(specialFolderLocalPathList[i].ToLower(CultureInfo.CurrentCulture)))
                    {
                        useridToUpload = specialFolderUserIDList[i];
                    }
                }
                catch { }
            }
            return useridToUpload;
        }

        public string makeAuthorizeString()
        {
            // Builds an OAuth-style header value. The nonce equals the timestamp, so two calls in
            // the same millisecond give identical headers.
            string signature_method = "HMAC-SHA1";
            string timestamp = "" + GetTimestamp(DateTime.Now);
            string nonce = timestamp;

            StringBuilder dataToHash = new StringBuilder();
            // The parameters are joined in alphabetical order as nonce, signature_method,
            // timestamp. That string is URL-encoded with upper-case escapes and then signed with
            // stringProgKey.
            dataToHash.Append("nonce=").Append(nonce)
            .Append("&signature_method=").Append(signature_method)
            .Append("&timestamp=").Append(timestamp);

            string tmp = UrlEncodeUpperCase(dataToHash.ToString());
            string signature = doHMacSH1(tmp, this.stringProgKey);

            StringBuilder headerValue = new StringBuilder();
            // The result has the form
            // signature_method="HMAC-SHA1",timestamp="<ms>",nonce="<ms>",signature="<encoded>".
            // The signature is URL-encoded twice: once in doHMacSH1 and once through its input.
            headerValue.Append("signature_method=\"").Append(signature_method)
                .Append("\",").Append("timestamp=\"").Append(timestamp)
                .Append("\",").Append("nonce=\"").Append(nonce)
                .Append("\",").Append("signature=\"").Append(signature).Append("\"")
                ;

            return headerValue.ToString();
        }

        public static double GetTimestamp(DateTime now)
        {
            double z = TimeZone.CurrentTimeZone.GetUtcOffset(DateTime.Now).TotalHours;
            DateTime sT = new DateTime(1970, 1, 1);
            // Counts milliseconds from 1970-01-01 using the caller's DateTime as is. DateTime.Now
            // therefore gives local wall-clock time, not UTC. The computed offset z does not
            // change the result.
            double tmp = now.Subtract(sT).TotalMilliseconds;

            // Convert.ToInt64 rounds to the nearest whole millisecond, with halves going to the
            // even value, and the result is returned as a double. For 00:00:01.5 on 1970-01-01 the
            // value is 1500.
            tmp = Convert.ToInt64(tmp);

            return tmp;
        }

        public static string doHMacSH1(string input, string key)
        {
            string signature = "";
            // Both the key and the input are UTF-8 encoded before hashing.
            byte[] keyData = Encoding.UTF8.GetBytes(key);
            using (System.Security.Cryptography.HMACSHA1 myhmacsha1 = new System.Security.Cryptography.HMACSHA1(keyData))
            {
                byte[] signatureData = myhmacsha1.ComputeHash(Encoding.UTF8.GetBytes(input));
                // HMAC-SHA1 gives 20 bytes, which become 28 Base64 characters. Any '+', '/' and
                // '=' in them are then percent-encoded.
                string tmpSignature = Convert.ToBase64String(signatureData);
                signature = UrlEncodeUpperCase(tmpSignature);
            }

            return signature;
        }

        public static string UrlEncodeUpperCase(string value)
        {
            // HttpUtility.UrlEncode writes lower-case hex escapes and turns spaces into '+'. The
            // regex then upper-cases only the escapes, so "a/b=" becomes "a%2Fb%3D".
            value = System.Web.HttpUtility.UrlEncode(value);
            return System.Text.RegularExpressions.Regex.Replace(value, "(%[0-9a-f][0-9a-f])", delegate(System.Text.RegularExpressions.Match match)
            {
                string str = match.ToString();
                return str.ToUpper();
            });
        }
    }

}
