/*
 * Mirrors a local directory tree to a remote folder service and keeps per-user registry records
 * that other modules read. uploadFolder finds the remote id for one directory in one of three
 * ways: a stored mirror value, an XML create request, or a propfind lookup when the name already
 * exists. It then uploads each file through uploadFile with retries and calls itself for each
 * subfolder with that id as parent; with computeStat set it only tallies counts and sizes through
 * addRuleStatValue and never contacts the server. Path-keyed mirror values (FOLDER_ID,
 * PRESENTATION, FILE_STAT, FILE_STAT2) and the fields tokenString, etagString and lasterror are
 * shared with the rest of the class, so a reply that empties tokenString makes later upload-mode
 * calls return false at once. The remaining methods read backup and exclusion rules from registry
 * value names and maintain short recent-file and problem-file lists under the user's key.
 */
using System;
using System.IO;
using System.Xml;
using System.Windows.Forms;
using System.Web;
using System.Threading;
using System.Management;
using Obsaza.Utility;
using Microsoft.VisualBasic;


namespace RalvoRio.Lorravel
{    
    partial class BulkProcess
    {     
        #region "upload folder"
        /// <summary>
        /// Returns false in these cases: the parent id is refused, a stop is requested before
        /// starting, no token is held, the folder request fails, an exception escapes, a file
        /// upload ends with status 221 or -400, or a subfolder call fails. A file upload that fails
        /// for any other reason only marks the folder presentation "0", and the method still
        /// returns true. A stop noticed after a file upload returns true at once, and a local
        /// directory that no longer exists gets only the folder id step and a true result.
        /// </summary>
        public bool uploadFolder(string folderFullPath, string parentFolderID, bool isBackup, bool computeStat, bool isTriggered, bool FromUploadFolder, long FileSizeLimit, string FileExtLimit)
        {            
            try
            {
                // The literal marker is refused before any other check, in both modes.
                if (parentFolderID == "system.notfund")
                {
                    debugLog("ERROR", "uploadFolder(): invalid parentFolderID");
                    return false;
                }                

                // check parentID
                if (!computeStat)
                {
                    try
                    {
                        // Only whether the parse succeeds matters: a non-numeric or out-of-range
                        // id such as "12a" or "" throws, and the call ends. Stat mode skips this
                        // check because it needs no remote ids, and its recursive calls pass an
                        // empty FolderID that would fail here.
                        Convert.ToInt32(parentFolderID);
                    }
                    catch
                    {
                        debugLog("ERROR!", "parentFolderID error: " + parentFolderID);
                        return false;
                    }
                }                
                // check if stop upload
                if (!computeStat)
                    if (isStopOpNow(isBackup))
                        return false;
                                
                //==============================================
                // GetSpecialFolderUserId
                //==============================================
                string SpecialFolderUserId = GetspecialFolderUerId(folderFullPath);
                

                string[] Files;
                string[] Subfolders;                                
                string FolderID = "";                

                // Splitting on both '\\' and the platform separator takes the last segment as the
                // display name whichever form the path uses. A trailing separator, as in
                // "C:\a\b\", leaves an empty last segment and so an empty name.
                string[] folderFullPathSplit = folderFullPath.Split('\\', Path.DirectorySeparatorChar);
                string aFolderName = folderFullPathSplit[folderFullPathSplit.Length - 1];

                // FOLDER_ID is the stored remote id, while FolderID is the id actually passed as
                // parent for this folder's files and subfolders; FolderID stays empty in stat
                // mode.
                string FOLDER_ID = "";

                //READ FOLDER_ID
                if (!computeStat)
                {
                    // Without a token no request can be built, so upload mode stops here. An empty
                    // etag is replaced by "system.new" before the first request.
                    if (tokenString == "") return false;
                    if (etagString == "") etagString = "system.new";
                    
                    // A non-empty stored id means the folder was created earlier and is reused
                    // with no server call; only an empty value leads to the create request below.
                    FOLDER_ID = getMirrorValue("FOLDER_ID", folderFullPath);

                    //==============================================
                    // opParentFolder
                    //==============================================
                    if (FOLDER_ID == "" && FOLDER_ID != "system.folder")
                    {
                        //Create new folder   
                        string xmlStr;
                        string r = "";

                        XmlDocument xmlDoc1 = new XmlDocument();                        
                        // The folder is marked "0" before the request, so it stays marked
                        // incomplete unless the final presentation step sets "1".
                        changePresentation(folderFullPath, "0", isBackup, true);

                        string tmpText;
                        // Only backup uploads carry the computerseq element with ComputerSeq.
                        if (isBackup)
                            tmpText = "<computerseq>" + ComputerSeq + "</computerseq>";
                        else
                            tmpText = "";
                        // Whole seconds between unix_start_time and the current UTC time.
                        // Convert.ToUInt64 rounds the double to the nearest integer with ties to
                        // even (12.5 gives 12, 13.5 gives 14), and a span of -0.5 seconds or less
                        // would throw into the outer catch. The same value is sent as creation,
                        // access and write time.
                        string creationTime = Convert.ToString(Convert.ToUInt64((DateTime.UtcNow - unix_start_time).TotalSeconds));
                        string finfo = "";

                        //檔案隱藏或系統註解
                        try
                        {
                            // finfo becomes the lower-cased attribute flags; for example, Hidden
                            // plus Directory gives "hidden, directory". If the directory cannot be
                            // read, the catch leaves finfo empty and the request still goes out.
                            DirectoryInfo dfi = new DirectoryInfo(folderFullPath);
                            finfo = dfi.Attributes.ToString().ToLower();
                            dfi = null;
                        }
                        catch { }

                        // Up to 50 attempts: a reply containing status 999 waits 5 seconds and
                        // tries again, and any other reply ends the loop, so the longest wait is
                        // about 250 seconds. If all 50 replies carry 999, the reply reaches the
                        // final else branch below and the method returns false.
                        for (int failCount = 0; failCount < 50; failCount++)
                        {
                            // If GetspecialFolderUerId returns a non-empty id that differs from
                            // userID, the request names that id, adds isgroupaware and passes the
                            // extra true argument to postData. Otherwise the folder is created
                            // under userID.
                            if (SpecialFolderUserId == userID || string.IsNullOrEmpty(SpecialFolderUserId))
                            {
                                xmlStr = "<create><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + 
                                    userID + "</userid><parent>" + parentFolderID + "</parent>" + tmpText + "<display>" + 
                                    SimpleBase64.Encode(aFolderName) + "</display><isencrypted>0</isencrypted><attribute>" +
                                    "<creationtime>" + creationTime + "</creationtime>" + 
                                    "<lastaccesstime>" + creationTime + "</lastaccesstime>" + 
                                    "<lastwritetime>" + creationTime + "</lastwritetime>" + 
                                    "<finfo>" + finfo + "</finfo></attribute><issharing>0</issharing></create>";
                                // The last reply r is kept after the loop, and the status checks
                                // below sort it by substring match.
                                r = postData(SURL1.infoRelayURL + "/folder/create/", xmlStr, isBackup);
                            }
                            else
                            {
                                xmlStr = "<create><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + 
                                    SpecialFolderUserId + "</userid><parent>" + parentFolderID + "</parent>" + tmpText + "<display>" + 
                                    SimpleBase64.Encode(aFolderName) + "</display><isencrypted>0</isencrypted><attribute>" +
                                    "<creationtime>" + creationTime + "</creationtime>" + 
                                    "<lastaccesstime>" + creationTime + "</lastaccesstime>" + 
                                    "<lastwritetime>" + creationTime + "</lastwritetime>" + 
                                    "<finfo>" + finfo + "</finfo></attribute><issharing>0</issharing><isgroupaware>1</isgroupaware></create>";
                                r = postData(SURL1.infoRelayURL + "/folder/create/", xmlStr, isBackup, true);
                            }

                            if (r.IndexOf("<status>999</status>") != -1)
                                Thread.Sleep(5000);
                            else
                                break;
                        }

                        // Status 2 calls CallApiStatus2OP and empties tokenString, so every later
                        // upload-mode call fails the token check until the token is set again. The
                        // closing tag in the pattern keeps it from matching status 20.
                        if (r.IndexOf("<status>2</status>") != -1)
                        {
                            CallApiStatus2OP();
                            tokenString = "";
                            
                            Files = null;
                            Subfolders = null;
                            folderFullPathSplit = null;
                            xmlDoc1 = null;
                            debugLog("ERROR", "uploadFolder status 2");
                            return false;
                        }
                        else if (r.IndexOf("<status>20</status>") != -1)
                        {                            
                            // Status 20 goes to CallApiStatusNeedResetPwd and ends the call but
                            // leaves the token as it is.
                            debugLog("ERROR", "uploadFolder: status 20");
                            CallApiStatusNeedResetPwd();
                            return false;                            
                        }
                        else if (r.IndexOf("<status>218</status>") != -1)
                        {
                            //folder not exist
                            xmlDoc1 = null;
                            // For 218, the stored FOLDER_ID and PRESENTATION of the parent
                            // directory are cleared, this folder's PRESENTATION is cleared, and
                            // uploadingFlag is dropped.
                            setMirrorValue("FOLDER_ID", Path.GetDirectoryName(folderFullPath), "");
                            setMirrorValue("PRESENTATION", Path.GetDirectoryName(folderFullPath), "");
                            setMirrorValue("PRESENTATION", folderFullPath, "");
                            uploadingFlag = false;
                            debugLog("ERROR", "uploadFolder status 218");


                            //-------
                            deleteMirror(FSIO_GetFItemParentFolderPath(folderFullPath));
                            // The parent's mirror entries are deleted and its presentation set to
                            // "0"; for backups, CheckPCFolder is consulted and PCFolderNotExist is
                            // called when it returns false.
                            setMirrorValue("PRESENTATION", FSIO_GetFItemParentFolderPath(folderFullPath), "0");
                            if (isBackup)
                            {
                                if (!CheckPCFolder())
                                {
                                    PCFolderNotExist();
                                }
                            }
                            return false;
                        }
                        else if (r.IndexOf("<status>214</status>") != -1)
                        {
                            //folder already exist, read folder id                            
                            debugLog("ERROR", "uploadFolder status 214");                            

                            // The propfind asks for an item with this folder's encoded name under
                            // the same parent. It makes the same own-user versus other-user choice
                            // as the create request, using isshared instead of isgroupaware, and
                            // reuses tmpText to hold the request.
                            if (SpecialFolderUserId == userID || string.IsNullOrEmpty(SpecialFolderUserId))
                            {
                                tmpText = "<propfind><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid><parent>" + parentFolderID + "</parent><find>" + SimpleBase64.Encode(aFolderName) + "</find><type>system.folder</type></propfind>";
                            }
                            else
                            {
                                tmpText = "<propfind><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + SpecialFolderUserId + "</userid><parent>" + parentFolderID + "</parent><find>" + SimpleBase64.Encode(aFolderName) + "</find><type>system.folder</type><isshared>1</isshared></propfind>";
                            }

                            r = postData(SURL1.infoRelayURL + "/find/propfind/", tmpText, isBackup);

                            if (r.IndexOf("<status>2</status>") != -1)
                            {
                                CallApiStatus2OP();
                                tokenString = "";
                                
                                Files = null;
                                Subfolders = null;
                                folderFullPathSplit = null;
                                xmlDoc1 = null;
                                return false;
                            }
                            else if (r.IndexOf("<status>20</status>") != -1)
                            {
                                debugLog("ERROR", "propfind: status 20");
                                CallApiStatusNeedResetPwd();
                                return false;     
                            }
                            else if (r.IndexOf("<status>999</status>") != -1)
                            {
                                // Here status 999 is not retried: the token is emptied and the
                                // call ends after a single attempt.
                                tokenString = "";                                
                                Files = null;
                                Subfolders = null;
                                folderFullPathSplit = null;
                                xmlDoc1 = null;
                                return false;
                            }
                            else
                            {
                                // The reply must parse as XML with a root propfind element holding
                                // scrip, type and id; a malformed or incomplete reply throws into
                                // the outer catch, which marks the folder "0" and returns false.
                                // The returned scrip replaces etagString for later requests.
                                xmlDoc1.LoadXml(r);

                                XmlNodeList xmlNodeL1 = xmlDoc1.SelectNodes("propfind");

                                etagString = xmlNodeL1.Item(0).SelectNodes("scrip").Item(0).InnerText;
                                string propfindType = xmlNodeL1.Item(0).SelectNodes("type").Item(0).InnerText;

                                // An existing item of another type with that name cannot serve as
                                // the parent, so the call gives up.
                                if (propfindType == "system.folder")
                                {
                                    FolderID = xmlNodeL1.Item(0).SelectNodes("id").Item(0).InnerText;
                                    debugLog("INFO", "reused folder, folderID = " + FolderID);
                                }
                                else
                                {
                                    Files = null;
                                    Subfolders = null;
                                    folderFullPathSplit = null;
                                    xmlDoc1 = null;
                                    return false;
                                }
                            }
                        }
                        else if (r.IndexOf("<status>0</status>") != -1)
                        {
                            //go on
                            xmlDoc1.LoadXml(r);
                            // Status 0: the create reply carries the new id and the next scrip,
                            // which becomes etagString.
                            XmlNodeList xmlNodeL1 = xmlDoc1.SelectNodes("create");

                            etagString = xmlNodeL1.Item(0).SelectNodes("scrip").Item(0).InnerText;
                            FolderID = xmlNodeL1.Item(0).SelectNodes("id").Item(0).InnerText;
                            debugLog("INFO", "created a new folder, folderID = " + FolderID);
                        }
                        else
                        {                            
                            // Any other reply ends the call with false, including a 999 that
                            // persisted through all 50 attempts.
                            Files = null;
                            Subfolders = null;
                            folderFullPathSplit = null;
                            xmlDoc1 = null;
                            return false;

                        }
                        // The id is stored only after a create or propfind success. TotalFolders
                        // is then raised once under the folder path and once under the empty key.
                        setMirrorValue("FOLDER_ID", folderFullPath, FolderID);
                        addRuleStatValue(folderFullPath, "TotalFolders", 1);
                        addRuleStatValue("", "TotalFolders", 1);
                        xmlDoc1 = null;
                    }
                    //==============================================
                    // opParentFolder End
                    //==============================================

                    // reuse stored folder id
                    else
                    {
                        // A reused id makes no request and adds no folder count.
                        FolderID = FOLDER_ID;
                    }
                }
                else
                {
                    // Stat mode counts a folder only when it already has a stored id.
                    string ParentFolder_ID = getMirrorValue("FOLDER_ID", folderFullPath);
                    if (ParentFolder_ID != "")
                    {
                        addRuleStatValue(folderFullPath, "TotalFolders", 1);
                        addRuleStatValue("", "TotalFolders", 1);
                    }
                }
                //==============================================
                // Upload OP
                //==============================================
                //set var
                bool AppFailtWarnFlag = false;
                // uploadOK decides the folder's final presentation, and AppFailtWarnFlag decides
                // the return value. A plain file failure clears only uploadOK, while status 221,
                // -400 or a failed subfolder clears uploadOK and also sets the flag.
                bool uploadOK = true;

                if (Directory.Exists(folderFullPath))
                {                    
                    // Both listings are taken once, so items added during the pass wait for a
                    // later run.
                    Files = Directory.GetFiles(folderFullPath, "*.*");
                    Subfolders = Directory.GetDirectories(folderFullPath, "*");
                    // set presentation
                    if (getPresentation(folderFullPath) == "")
                    {                        
                        // An unset presentation becomes "0" when the folder has any files or
                        // subfolders and "1" when it is empty. refreshExplore runs only when the
                        // value was first set here.
                        if (Files.Length > 0 || Subfolders.Length > 0)
                        {
                            setPresentation(folderFullPath, "0", isBackup);
                        }                       
                        else
                        {
                            setPresentation(folderFullPath, "1", isBackup);                            
                        }
                        refreshExplore(folderFullPath);
                    }
                    //upaload files under this folder
                    for (int i = 0; i < Files.Length; i++)
                    {
                        // Excluded paths are skipped entirely: not counted, not uploaded and not
                        // marked.
                        if (!isInExcludeList(Files[i], isBackup))
                        {                            
                            if (computeStat)
                            {
                                // In stat mode the totals are added every time this runs, and
                                // FILE_STAT "1" records that, so a following upload pass does not
                                // add them again.
                                Thread.Sleep(5);
                                long FileSize = getFileSize(Files[i]);

                                addRuleStatValue(Files[i], "TotalFiles", 1);
                                addRuleStatValue(Files[i], "TotalSize", FileSize);
                                addRuleStatValue("", "TotalFiles", 1);
                                addRuleStatValue("", "TotalSize", FileSize);
                                setMirrorValue("FILE_STAT", Files[i], "1");

                                bool ok_add_items = true;
                                // A limit of 0 or less turns the size check off. For example, with
                                // a limit of 1048576 a 2000000-byte file is listed as a problem
                                // with status "-221:1048576", marked "0", and its FILE_STAT2
                                // cleared so it does not count as processed. Problem list type 3
                                // is used for backups and type 1 otherwise.
                                if (FileSizeLimit > 0 && FileSize > FileSizeLimit)
                                {
                                    debugLog("INFO", "uploadFolder upload File pass(1), fileSize>" + FileSizeLimit + "   Path:" + Files[i]);
                                    if (isBackup)
                                        updateProblemFileList(Files[i], "-221:" + FileSizeLimit, 3);
                                    else
                                        updateProblemFileList(Files[i], "-221:" + FileSizeLimit, 1);

                                    setPresentation(Files[i], "0", isBackup);
                                    setMirrorValue("FILE_STAT2", Files[i], "");
                                    ok_add_items = false;
                                }
                                else if (IsFileExtCanSync(Files[i], FileExtLimit) == false)
                                {
                                    // Files whose extension IsFileExtCanSync rejects for
                                    // FileExtLimit are listed with status "-100" and marked "0" in
                                    // the same way.
                                    debugLog("INFO", "scanAFolder upload File(from folder) pass(3), file Ext Limit(" + FileExtLimit + "), Path:" + Files[i]);
                                    if (isBackup)
                                        updateProblemFileList(Files[i], "-100", 3);
                                    else
                                        updateProblemFileList(Files[i], "-100", 1);

                                    setPresentation(Files[i], "0", isBackup);
                                    setMirrorValue("FILE_STAT2", Files[i], "");
                                    ok_add_items = false;
                                }

                                if (ok_add_items)
                                {
                                    // A file that passed the checks counts as processed only if
                                    // its presentation is already "1". FILE_STAT2 "1" then keeps
                                    // the upload path from counting it twice, and an unset
                                    // presentation becomes "0".
                                    if (getPresentation(Files[i]) == "1")
                                    {
                                        addRuleStatValue(Files[i], "ProcessedFiles", 1);
                                        addRuleStatValue(Files[i], "ProcessedSize", FileSize);
                                        addRuleStatValue("", "ProcessedFiles", 1);
                                        addRuleStatValue("", "ProcessedSize", FileSize);                                        
                                        setMirrorValue("FILE_STAT2", Files[i], "1");
                                    }
                                    else if (getPresentation(Files[i]) == "")
                                    {
                                        setPresentation(Files[i], "0", isBackup);
                                        setMirrorValue("FILE_STAT2", Files[i], "");
                                    }
                                }
                            }
                            else
                            {
                                // RTN starts as a failure with status -999. If the retry loop
                                // never runs (MaxConnRetryCount of 0 or multi_retry false) or
                                // exits before uploadFile is called, the file goes through the
                                // failure handling below.
                                Thread.Sleep(15);
                                uploadFile_Return RTN = new uploadFile_Return();
                                RTN.Status = -999;
                                RTN.UpoadOK = false;

                                int RetryTimes = 0;
                                // The 5-second sleep and the counter increment run only when an
                                // attempt continues, and every break skips them. Values assigned
                                // to RetryTimes just before a break only change the retry count
                                // that is logged.
                                for (; (RetryTimes < MaxConnRetryCount && multi_retry); Thread.Sleep(5000), RetryTimes++)
                                {
                                    // lasterror is checked before each attempt. "224" is cleared
                                    // and the file abandoned; "NOT_EXIST" and "221" abandon the
                                    // file but stay set, so each remaining file in this folder is
                                    // abandoned the same way without an upload.
                                    if (this.lasterror == "224")
                                    {
                                        RetryTimes = 10;
                                        this.lasterror = "";
                                        break;
                                    }    
                                    else if (this.lasterror == "NOT_EXIST")
                                    {
                                        RetryTimes = 10;
                                        break;                                        
                                    }
                                    else if (this.lasterror == "221")
                                    {
                                        RetryTimes = 10;
                                        break;
                                    }
                                    else if (this.lasterror == "218")
                                    {
                                        // For "218", the parent folder's mirror entries are
                                        // deleted and its presentation reset before the file is
                                        // abandoned; for backups, a false CheckPCFolder also
                                        // triggers PCFolderNotExist.
                                        deleteMirror(FSIO_GetFItemParentFolderPath(folderFullPath));
                                        setMirrorValue("PRESENTATION", FSIO_GetFItemParentFolderPath(folderFullPath), "0");
                                        RetryTimes = 9;
                                        if (isBackup)
                                        {
                                            if (!CheckPCFolder())
                                            {
                                                PCFolderNotExist();
                                                RetryTimes = 10;
                                            }
                                        }
                                        break;
                                    }

                                    // The size is reread on each attempt, and totals are added
                                    // only while FILE_STAT is empty, so a file already counted by
                                    // a stat pass or an earlier attempt is not counted again.
                                    long FileSize = getFileSize(Files[i]);
                                    if (getMirrorValue("FILE_STAT", Files[i]) == "")
                                    {
                                        addRuleStatValue(Files[i], "TotalFiles", 1);
                                        addRuleStatValue(Files[i], "TotalSize", FileSize);
                                        addRuleStatValue("", "TotalFiles", 1);
                                        addRuleStatValue("", "TotalSize", FileSize);
                                        setMirrorValue("FILE_STAT", Files[i], "1");
                                    }
                                    
                                    // Size and extension rules are checked again inside the loop.
                                    // A rejected file is listed as a problem, and the break leaves
                                    // RTN failed, so it also passes through the failure handling
                                    // below and is recorded as a failed upload.
                                    if (FileSizeLimit > 0 && FileSize > FileSizeLimit)
                                    {
                                        debugLog("INFO", "uploadFolder upload File pass(1), fileSize>" + FileSizeLimit + "   Path:" + Files[i]);
                                        if (isBackup)
                                            updateProblemFileList(Files[i], "-221:" + FileSizeLimit, 3);
                                        else
                                            updateProblemFileList(Files[i], "-221:" + FileSizeLimit,  1);

                                        break;
                                    }
                                    else if (IsFileExtCanSync(Files[i], FileExtLimit) == false)
                                    {
                                        debugLog("INFO", "uploadFolder upload File pass(1), fileSize>" + FileSizeLimit + "   Path:" + Files[i]);
                                        if (isBackup)
                                            updateProblemFileList(Files[i], "-100", 3);
                                        else
                                            updateProblemFileList(Files[i], "-100", 1);
                                        break;
                                    }

                                    // The fifth argument tells uploadFile whether this is the last
                                    // file in the folder.
                                    RTN = uploadFile(Files[i], FolderID, isBackup, computeStat, (i + 1 == Files.Length), isTriggered);

                                    // A stop request checked after each upload returns true at
                                    // once, leaving the remaining files and the folder
                                    // presentation untouched.
                                    if (isStopOpNow(isBackup))
                                    {
                                        return true;
                                    }
                                    else if (RTN.UpoadOK)
                                    {
                                        // Processed totals are added once per file, guarded by
                                        // FILE_STAT2.
                                        if (getMirrorValue("FILE_STAT2", Files[i]) == "")
                                        {
                                            addRuleStatValue(Files[i], "ProcessedFiles", 1);
                                            addRuleStatValue(Files[i], "ProcessedSize", FileSize);
                                            addRuleStatValue("", "ProcessedFiles", 1);
                                            addRuleStatValue("", "ProcessedSize", FileSize);
                                            setMirrorValue("FILE_STAT2", Files[i], "1");
                                        }
                                        // A successful upload ends the attempts without the
                                        // 5-second sleep.
                                        break;
                                    }
                                    else if (RTN.Status == 221)
                                    {
                                        // Status 221 and -400 end the attempts and make the whole
                                        // call return false. Status -999 ends them without setting
                                        // that flag, as does a file that has disappeared.
                                        RetryTimes = 10;
                                        AppFailtWarnFlag = true;
                                        break;
                                    }
                                    else if (RTN.Status == -400)
                                    {
                                        RetryTimes = 10;
                                        AppFailtWarnFlag = true;
                                        break;
                                    }
                                    else if (RTN.Status == -999)
                                    {
                                        RetryTimes = 10;
                                        break;
                                    }
                                    else if (File.Exists(Files[i]) == false)
                                    {
                                        break;
                                    }
                                    else
                                    {
                                        try
                                        {
                                            // For triggered uploads the file is opened for reading
                                            // to test whether it can be read. If the open throws,
                                            // the loop waits 3 seconds and raises the counter to
                                            // at least 7: with MaxConnRetryCount 10, a failed open
                                            // on attempt 0 leaves only attempts 8 and 9. Every
                                            // other outcome retries after the 5-second sleep.
                                            if (isTriggered != false)
                                            {
                                                FileStream stream1 = null;
                                                stream1 = File.Open(Files[i], FileMode.Open, FileAccess.Read);
                                                stream1.Close();
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            Thread.Sleep(3000);
                                            if (RetryTimes < 7)
                                                RetryTimes = 7;
                                        }
                                    }                                    
                                }
                                // On failure, lastChangeSeq is cleared for non-backup uploads and
                                // this folder's final presentation becomes "0".
                                // SetAllParentPRESENTATION is called on triggerfullPath (a field,
                                // not this folder) and that path's own presentation is set to "0",
                                // EventInOffLine is raised by one, and the failure is written to
                                // history.
                                if (RTN.UpoadOK == false)
                                {
                                    debugLog("INFO", "upload file error! retry=" + Convert.ToString(RetryTimes));
                                    if (isBackup == false)
                                        this.lastChangeSeq = "";
                                    uploadOK = false;
                                    SetAllParentPRESENTATION(triggerfullPath, "0");
                                    setMirrorValue("PRESENTATION", triggerfullPath, "0");                                    
                                    OBPD.EventInOffLine = OBPD.EventInOffLine + 1;
                                    addHistory("upload:" + Files[i], "Fail", isBackup);
                                }
                            }

                        }
                    }
                    //upaload subfolders under this folder
                    for (int i = 0; i < Subfolders.Length; i++)
                    {
                        // Subfolders are handled after all files, each by a recursive call that
                        // takes this folder's FolderID as parent.
                        if (!isInExcludeList(Subfolders[i], isBackup))
                        {
                            // read folder id
                            bool OP_result = true;

                            // This is the same lasterror check as for files, except that "221" is
                            // not tested. Here the 5-second wait follows a failed call inside the
                            // body. Because OP_result starts as true, a break at the check before
                            // any call leaves that subfolder not counted as failed.
                            for (int RetryTimes = 0; (RetryTimes < MaxConnRetryCount && multi_retry); RetryTimes++)
                            {
                                if (this.lasterror == "224")
                                {
                                    RetryTimes = 10;
                                    this.lasterror = "";
                                    break;
                                }  
                                else if (this.lasterror == "NOT_EXIST")
                                {
                                    RetryTimes = 10;
                                    break;
                                }  
                                else if (this.lasterror == "218")
                                {
                                    deleteMirror(FSIO_GetFItemParentFolderPath(folderFullPath));
                                    setMirrorValue("PRESENTATION", FSIO_GetFItemParentFolderPath(folderFullPath), "0");
                                    RetryTimes = 9;
                                    if (isBackup)
                                    {
                                        if (!CheckPCFolder())
                                            PCFolderNotExist();
                                        RetryTimes = 10;
                                    }
                                    break;   
                                }

                                OP_result = uploadFolder(Subfolders[i], FolderID, isBackup, computeStat, isTriggered, FromUploadFolder, FileSizeLimit, FileExtLimit);

                                // The "1" set here stays in stat mode; in upload mode the final
                                // presentation step overwrites it based on uploadOK.
                                if (OP_result)
                                {
                                    setMirrorValue("PRESENTATION", folderFullPath, "1");                                                                       
                                    break;
                                }
                                debugLog("INFO", "upload folder error! retry=" + Convert.ToString(RetryTimes));
                                Thread.Sleep(5000);
                            }
                            // A subfolder that still fails after its retries clears uploadOK and
                            // sets the warning flag. This call then returns false, and the
                            // parent's own subfolder loop calls it again, walking the whole
                            // subtree anew.
                            if (OP_result == false)
                            {
                                uploadOK = false;
                                AppFailtWarnFlag = true;
                            }
                        }
                    }
                    // set presentation
                    if (computeStat == false)
                    {
                        // The folder is marked "1" only when every file and subfolder succeeded;
                        // refreshExplore follows either way.
                        if (uploadOK)
                            setMirrorValue("PRESENTATION", folderFullPath, "1");
                        else
                            setMirrorValue("PRESENTATION", folderFullPath, "0");
                        refreshExplore(folderFullPath);
                    }
                }
                Files = null;
                Subfolders = null;
                folderFullPathSplit = null;
                if (AppFailtWarnFlag)
                    return false;
                else
                    return true;
            }
            catch (Exception err)
            {
                // Any exception is logged and the folder reset to "0", including an XML parse
                // error or an I/O error while listing the directory.
                debugLog("ERROR", "upload folder error:" + folderFullPath + "==" + err.Message);
                changePresentation(folderFullPath, "0", isBackup, true);
                return false;
            }

        }
        #endregion
        /// <summary>
        /// Writes an empty MySyncFolder value under the user's ChangeSeq key; any failure to open
        /// or write the key is logged and otherwise ignored.
        /// </summary>
        private void resetMySyncFolderChangeSeq()
        {
            Microsoft.Win32.RegistryKey objRegistryKey;

            try
            {
                objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\ChangeSeq"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                objRegistryKey.SetValue("MySyncFolder", "");
                objRegistryKey.Close();
            }
            catch (Exception e)
            {
                debugLog("ERROR", "resetMySyncFolderChangeSeq err:" + e.Message);
            }

            objRegistryKey = null;
        }
        #region Backup Rule            
        /// <summary>
        /// Returns only the value names under the user's BackupRule key, which CheckBackupRules
        /// treats as paths; the value data is not read here.
        /// </summary>
        private string[] readBackupRule()
        {
            Microsoft.Win32.RegistryKey ObjRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupRule"));
            return ObjRegistryKey.GetValueNames();
        }

        /// <summary>
        /// A rule naming an existing file matches only that exact path, and a rule naming an
        /// existing directory matches any path beneath it. A rule whose path exists as neither
        /// never matches, and all comparisons ignore case.
        /// </summary>
        private bool CheckBackupRules(string uploadPath)
        {
            string[] keyPath = readBackupRule();

            // Listings give the system's separator between names ('/' under Mono); compare in the '\' form.
            uploadPath = uploadPath.Replace(Path.DirectorySeparatorChar, '\\');
            for (int i = 0; i < keyPath.Length; i++)
            {
                // Each rule is brought to the '\' form before the file and directory tests.
                keyPath[i] = keyPath[i].Replace(Path.DirectorySeparatorChar, '\\');
                if (File.Exists(keyPath[i]))
                {
                    if (uploadPath.ToLower() == keyPath[i].ToLower())
                    {
                        return true;
                    }
                }
                if (Directory.Exists(keyPath[i]))
                {
                    // The trailing '\' is trimmed and then added back in the comparison. So
                    // "C:\Docs\" and "C:\Docs" both match "c:\docs\a.txt", but not "c:\docsold\x"
                    // or "c:\docs" itself.
                    if (keyPath[i].ToLower().EndsWith(@"\"))
                        keyPath[i] = keyPath[i].ToLower().Substring(0, keyPath[i].ToLower().Length - 1);

                    if (uploadPath.ToLower().StartsWith(keyPath[i].ToLower() + @"\"))
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Value names under BackupExcluRule, compared by CheckBackupExcluRule.
        /// </summary>
        private string[] readBackupExcluRule()
        {
            Microsoft.Win32.RegistryKey ObjRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupExcluRule"));
            return ObjRegistryKey.GetValueNames();
        }

        /// <summary>
        /// Returns the data of the first BackupRule value whose name is a case-insensitive prefix
        /// of path, in GetValueNames order. No separator boundary is checked, so a rule "C:\Docs"
        /// also matches "C:\Docs2\a.txt". Any error, including non-string data, yields "".
        /// </summary>
        private string CheckBackupRule(string path)
        {
            string foldertargetid = "";
            try
            {
                Microsoft.Win32.RegistryKey ObjRegistryKeyBackupRule = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupRule"));
                string[] keyPath = ObjRegistryKeyBackupRule.GetValueNames();
                for (int i = 0; i < keyPath.Length; i++)
                {
                    if (path.ToLower().StartsWith(keyPath[i].ToLower()))
                    {
                        foldertargetid = (string)ObjRegistryKeyBackupRule.GetValue(keyPath[i]);
                        break;
                    }
                }
                ObjRegistryKeyBackupRule.Close();
            }
            catch { }
            return foldertargetid;
        }
        #endregion
        // store file list recently synced to Registry for cross module use
        private void updateRecentSyncFileList(string input)
        {
            // Keeps a newest-first list in values named "0", "1" and so on under the Files subkey.
            // The array size is fixed at 10 before NumberOfFiles is read, so that setting can only
            // shorten how many older entries are carried over. A missing NumberOfFiles converts to
            // 0 and falls back to 10.
            try
            {
                // read history
                int maxHistoryRecords = 10;
                string[] Recentfile = new string[maxHistoryRecords];

                Recentfile[0] = input;

                Microsoft.Win32.RegistryKey objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\RecentSyncFiles"));
                maxHistoryRecords = Convert.ToInt32((string)objRegistryKey.GetValue("NumberOfFiles"));
                if (maxHistoryRecords <= 0) maxHistoryRecords = 10;

                objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\RecentSyncFiles\Files"));
                string[] ValueNames = objRegistryKey.GetValueNames();
                // Older entries shift down one slot in GetValueNames order: with "0"=A and "1"=B,
                // adding C writes "0"=C, "1"=A and "2"=B.
                for (int i = 0; i < ValueNames.Length; i++)
                {
                    // At most maxHistoryRecords - 1 old entries are kept, leaving slot 0 for the
                    // new one; with NumberOfFiles 4, only three older entries follow it.
                    if (i >= maxHistoryRecords - 1)
                    {
                        break;
                    }
                    Recentfile[i + 1] = (string)objRegistryKey.GetValue(ValueNames[i]);
                }

                // RegistryKey.SetValue throws on a null value, so writing stops at the first
                // unfilled slot and the catch ends the method. Only the filled slots are
                // rewritten, and values with higher numbers keep their earlier contents.
                for (int i = 0; i < Recentfile.Length; i++)
                {
                    objRegistryKey.SetValue(Convert.ToString(i), Recentfile[i]);
                }

                objRegistryKey.Close();
                objRegistryKey = null;
            }
            catch { }

        }
        /// <summary>
        /// Same shifting list as updateRecentSyncFileList, kept under RecentCollaborationFiles.
        /// </summary>
        private void updateRecentCollaborationFileList(string input)
        {
            try
            {
                // read history
                int maxHistoryRecords = 10;
                string[] Recentfile = new string[maxHistoryRecords];
                Recentfile[0] = input;

                Microsoft.Win32.RegistryKey objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\RecentCollaborationFiles"));
                maxHistoryRecords = Convert.ToInt32((string)objRegistryKey.GetValue("NumberOfFiles"));
                if (maxHistoryRecords <= 0) maxHistoryRecords = 10;

                objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\RecentCollaborationFiles\Files"));
                string[] ValueNames = objRegistryKey.GetValueNames();
                for (int i = 0; i < ValueNames.Length; i++)
                {
                    if (i >= maxHistoryRecords - 1)
                    {
                        break;
                    }
                    Recentfile[i + 1] = (string)objRegistryKey.GetValue(ValueNames[i]);
                }

                for (int i = 0; i < Recentfile.Length; i++)
                {
                    objRegistryKey.SetValue(Convert.ToString(i), Recentfile[i]);
                }

                objRegistryKey.Close();
                objRegistryKey = null;
            }
            catch { }

        }

        /// <summary>
        /// Same shifting list, kept under RecentTeamFiles.
        /// </summary>
        private void updateRecentTeamFileList(string input)
        {
            try
            {
                // read history
                int maxHistoryRecords = 10;
                string[] Recentfile = new string[maxHistoryRecords];
                Recentfile[0] = input;

                Microsoft.Win32.RegistryKey objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\RecentTeamFiles"));
                maxHistoryRecords = Convert.ToInt32((string)objRegistryKey.GetValue("NumberOfFiles"));
                if (maxHistoryRecords <= 0) maxHistoryRecords = 10;

                objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\RecentTeamFiles\Files"));
                string[] ValueNames = objRegistryKey.GetValueNames();
                for (int i = 0; i < ValueNames.Length; i++)
                {
                    if (i >= maxHistoryRecords - 1)
                    {
                        break;
                    }
                    Recentfile[i + 1] = (string)objRegistryKey.GetValue(ValueNames[i]);
                }

                for (int i = 0; i < Recentfile.Length; i++)
                {
                    objRegistryKey.SetValue(Convert.ToString(i), Recentfile[i]);
                }

                objRegistryKey.Close();
                objRegistryKey = null;
            }
            catch { }

        }

        /// <summary>
        /// Same shifting list, kept under RecentBusinessFiles.
        /// </summary>
        private void updateRecentBusinessFileList(string input)
        {
            try
            {
                // read history
                int maxHistoryRecords = 10;
                string[] Recentfile = new string[maxHistoryRecords];
                Recentfile[0] = input;

                Microsoft.Win32.RegistryKey objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\RecentBusinessFiles"));
                maxHistoryRecords = Convert.ToInt32((string)objRegistryKey.GetValue("NumberOfFiles"));
                if (maxHistoryRecords <= 0) maxHistoryRecords = 10;

                objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\RecentBusinessFiles\Files"));
                string[] ValueNames = objRegistryKey.GetValueNames();
                for (int i = 0; i < ValueNames.Length; i++)
                {
                    if (i >= maxHistoryRecords - 1)
                    {
                        break;
                    }
                    Recentfile[i + 1] = (string)objRegistryKey.GetValue(ValueNames[i]);
                }

                for (int i = 0; i < Recentfile.Length; i++)
                {
                    objRegistryKey.SetValue(Convert.ToString(i), Recentfile[i]);
                }

                objRegistryKey.Close();
                objRegistryKey = null;
            }
            catch { }

        }

        // store file list recently backed up to Registry for cross module use
        private void updateRecentBackupFileList(string input)
        {
            // Same shifting list, kept under RecentBackupFiles.
            try
            {
                // read history
                int maxHistoryRecords = 10;
                string[] Recentfile = new string[maxHistoryRecords];

                Recentfile[0] = input;

                Microsoft.Win32.RegistryKey objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\RecentBackupFiles"));
                maxHistoryRecords = Convert.ToInt32((string)objRegistryKey.GetValue("NumberOfFiles"));
                if (maxHistoryRecords <= 0) maxHistoryRecords = 10;

                objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\RecentBackupFiles\Files"));
                string[] ValueNames = objRegistryKey.GetValueNames();
                for (int i = 0; i < ValueNames.Length; i++)
                {
                    if (i >= maxHistoryRecords - 1)
                    {
                        break;
                    }
                    Recentfile[i + 1] = (string)objRegistryKey.GetValue(ValueNames[i]);
                }
                for (int i = 0; i < Recentfile.Length; i++)
                {
                    objRegistryKey.SetValue(Convert.ToString(i), Recentfile[i]);
                }

                objRegistryKey.Close();
                objRegistryKey = null;
            }
            catch { }

        }

        /// <summary>
        /// Records one problem entry per path in the backup (3), sync (1) or SyncS (2) list. Any
        /// other type leaves the key null, so the first registry call throws and the error is only
        /// logged. The value name is the current tick count, and the data joins path, local time in
        /// the default string form, and status with char 2.
        /// </summary>
        internal void updateProblemFileList(string fullPath, string status, int ProblemFileType)
        {
            Microsoft.Win32.RegistryKey objRegistryKey;
            try
            {    
                // read history
                objRegistryKey = null;
                if (ProblemFileType == 3)
                    objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\ProblemFiles\Backup"));
                else if (ProblemFileType == 1) //sync
                    objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\ProblemFiles\Sync"));
                else if (ProblemFileType == 2) //sync
                    objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\ProblemFiles\SyncS"));

                //value name
                string keyName = DateTime.Now.Ticks.ToString();                                                
                string keyValue = fullPath + Chr(2) + DateTime.Now + Chr(2) + status;

                //*********************************
                string[] ValueNames = objRegistryKey.GetValueNames();
                // Earlier entries for the same path are deleted first, comparing the first char-2
                // field case-sensitively, so the list holds only the newest status per path.
                // Entries with an empty name or empty data are skipped.
                if (ValueNames.Length > 0)
                {
                    int i = 0;
                    while (i <= ValueNames.Length - 1)
                    {
                        string V = (string)objRegistryKey.GetValue(ValueNames[i]);
                        if (V == "" | ValueNames[i] == "")
                        {
                        }
                        else if (V.Split(Chr(2))[0] == fullPath)
                            objRegistryKey.DeleteValue(ValueNames[i]);
                        i++;
                    }
                }
                //*********************************

                objRegistryKey.SetValue(keyName, keyValue);
                objRegistryKey.Close();
                objRegistryKey = null;

            }
            catch (Exception e)
            {
                debugLog("ERROR", "updateProblemFileList Error:" + e.Message);
            }

            try
            {
                // Only the exact status "221" sends the bubble message built with maxfilesize and
                // sets PC221 to "1" under the product key. The "-221:<limit>" statuses written by
                // uploadFolder do not match it.
                if (status == "221")
                {
                    string szMessage = "";

                    szMessage = MSG_Normal_CurrentPackage1.Replace("%value%", maxfilesize) + " MB/n" + MSG_Normal_CurrentPackage2 + Chr(2) + Chr(2) + Chr(1);

                    objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\"));
                    sendBubbleMessage(szMessage);
                    objRegistryKey.SetValue("PC221", "1" );
                    objRegistryKey.Close();
                    objRegistryKey = null;
                }
            }
            catch { }
        }

        /// <summary>
        /// Returns the character with the given code; Convert.ToChar throws OverflowException
        /// outside 0 to 65535. Chr(2) separates the fields of problem entries.
        /// </summary>
        private char Chr(int i)
        {
            return Convert.ToChar(i);
        }

        // store file list recently synced to Registry for cross module use
        private void updateRecentSyncBookmarkList(string input)
        {
            // Same shifting list as the recent-file methods, under RecentSyncBookmark, but with
            // five slots and a fallback count of five.
            try
            {
                // read history
                int maxHistoryRecords = 5;
                string[] Recentfile = new string[maxHistoryRecords];

                Recentfile[0] = input;

                Microsoft.Win32.RegistryKey objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\RecentSyncBookmark"));
                maxHistoryRecords = Convert.ToInt32((string)objRegistryKey.GetValue("NumberOfFiles"));
                if (maxHistoryRecords <= 0) maxHistoryRecords = 5;

                objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\RecentSyncBookmark\Files"));
                string[] ValueNames = objRegistryKey.GetValueNames();
                for (int i = 0; i < ValueNames.Length; i++)
                {
                    if (i >= maxHistoryRecords - 1)
                    {
                        break;
                    }
                    Recentfile[i + 1] = (string)objRegistryKey.GetValue(ValueNames[i]);
                }
                for (int i = 0; i < Recentfile.Length; i++)
                {
                    objRegistryKey.SetValue(Convert.ToString(i), Recentfile[i]);
                }

                objRegistryKey.Close();
                objRegistryKey = null;
            }
            catch { }

        }           

        #region Backup Rule            

        /// <summary>
        /// Same first-prefix lookup as CheckBackupRule, over BackupExcluRule; any error yields "".
        /// </summary>
        private string GetBackupExcluRule(string path)
        {
            string foldertargetid = "";
            try
            {
                Microsoft.Win32.RegistryKey ObjRegistryKeyBackupRule = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupExcluRule"));
                string[] keyPath = ObjRegistryKeyBackupRule.GetValueNames();
                for (int i = 0; i < keyPath.Length; i++)
                {
                    if (path.ToLower().StartsWith(keyPath[i].ToLower()))
                    {
                        foldertargetid = (string)ObjRegistryKeyBackupRule.GetValue(keyPath[i]);
                        break;
                    }
                }
                ObjRegistryKeyBackupRule.Close();
                ObjRegistryKeyBackupRule = null;
            }
            catch { }
            return foldertargetid;
        }


        /// <summary>
        /// Only an exact, case-sensitive match against a value name counts, with no separator
        /// normalization or directory prefix, unlike CheckBackupRules.
        /// </summary>
        private bool CheckBackupExcluRule(string uploadPath)
        {
            string []keyPath = readBackupExcluRule();

            for (int i = 0; i < keyPath.Length; i++)
            {                
                if (uploadPath == keyPath[i]) return true;

            }            
            return false;
        }
        /// <summary>
        /// Splits ExcludeFileType on '|', so "a|b" gives ["a","b"].
        /// </summary>
        private string[] readExcludeFileType()
        {
            string RegValue;
            Microsoft.Win32.RegistryKey objRegistryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupSetting"));
            RegValue = (string)objRegistryKey.GetValue("ExcludeFileType");
            // A missing value becomes "", which splits into one empty entry rather than an empty
            // array.
            if (RegValue == null) RegValue = "";
            objRegistryKey.Close();
            objRegistryKey = null;
            return RegValue.Split('|');
        }
        #endregion
    }
}
