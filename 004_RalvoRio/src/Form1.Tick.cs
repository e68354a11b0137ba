/*
 * Runs the form's recurring background cycle. Each timer tick reloads settings from the
 * current-user registry. While no token is held, it reads the stored user id and password, decoded
 * with pcid, copies the form's configuration onto handleAAA and asks it for a token. A token fans
 * out into rule loading, bulk-process setup, the lost-file fetch, the sync-folder move and the
 * scan-timer start, while each failure status decides which stored credentials are wiped. With
 * backup enabled and a valid token, the tick then works off queued backup-now registry values and
 * reports lost files. The remaining methods build or delete Explorer shortcuts to the sync, team,
 * project and collaboration folders.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Web;
using System.Windows.Forms;
using System.IO;
using System.Xml;
using System.Security.Cryptography;

using RalvoRio.Lorravel;

namespace RalvoRio
{
	public partial class Form1 : System.Windows.Forms.Form
	{
        /// <summary>
        /// Elapsed handler of a System.Timers.Timer, so it runs on a thread-pool thread rather than
        /// the UI thread. The timer is stopped on entry and re-armed on the way out, so a slow tick
        /// (two token requests plus HTTP posts) never overlaps the next one. The one path that
        /// leaves it stopped is the missing-current-user exit, which ends the application.
        /// </summary>
        private void tickTimer_Tick(object sender, System.Timers.ElapsedEventArgs e)
        {
            // Re-enabled at the end of the method, after the outer catch, and in the
            // backup-disabled early return. The Application.Exit path deliberately does not
            // restart it.
            tickTimer.Enabled = false;
            try
            {
                Microsoft.Win32.RegistryKey RK7;
                // No current user means there is nothing to log in as. The stored password and id
                // are blanked first, so a restart does not pick up stale credentials, and then the
                // application exits.
                if(getCurrentUser()=="")
                {
                    debugLog("INFO","userid = null, set userID, userPassword is null and exit application!");
                    // Opened with ReadWriteSubTree because SetValue follows. If this registry
                    // access throws, the outer catch logs it and the timer is restarted instead of
                    // the app exiting.
                    RK7 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                    RK7.SetValue("USERPASSWORD", "");
                    RK7.SetValue("USERID", "");
                    RK7.Close();
                    debugLog("Error", "F1 tickTimer_Tick End App");
                    // Returning right after Exit skips the re-arm at the bottom, so no further
                    // tick starts while the application shuts down.
                    Application.Exit();
                    return;
                }
                try
                {
                    // Verbose logging is re-read on every tick, so editing the DebugShowAll value
                    // takes effect without a restart. Only the exact string "1" turns it on; any
                    // other value, or any exception while reading, leaves it false.
                    Microsoft.Win32.RegistryKey RK8 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"));
                    if (((string)RK8.GetValue("DebugShowAll")) == "1")
                        ShowAllLog = true;
                    else
                        ShowAllLog = false;
                }
                catch (Exception)
                {
                    ShowAllLog = false;
                }
                // Cached for this tick only; it is checked after the login block to decide whether
                // backup-now and lost-file work runs.
                setting_backupEnable = getBackupEnable();
                // Login is attempted only from EMPTY. Once VALID_TOKEN is reached, later ticks
                // skip this block until the getToken check below drops the state back to EMPTY.
                if(stateAAA==STATEAAA.EMPTY)
                {
                    // GetUid and GetPwd return "" on any exception, so an unreadable registry
                    // simply skips the login attempt for this tick instead of failing it.
                    userID = GetUid(pcid);
                    userPassword = GetPwd(pcid);
                    if(userID!=""&&userPassword!="")
                    {
                        debugLog("INFO","check id/pwd:"+userID);
                        // handleAAA is built once and reused across ticks. SURL1 is created on
                        // demand first, because it is handed to the constructor by ref together
                        // with the log.
                        if(handleAAA==null)
                        {
                            if (this.SURL1 == null)
                                this.SURL1 = new RalvoRio.Lorravel.ServerURL();  
                            handleAAA=new RalvoRio.Lorravel.AAA(ref log, ref this.SURL1);
                            // Only copied when the object is first created; later changes to the
                            // form's inlastCommand are not pushed on subsequent ticks, unlike the
                            // fields below.
                            handleAAA.inlastCommand=this.inlastCommand; //copy from global
                        }
                        // Every login attempt refreshes handleAAA from the form's current fields,
                        // so settings changed between ticks are seen by the next requestToken.
                        handleAAA.isPrivate = isPrivate;
                        handleAAA.HomeCloud_isHomeCloud=this.HomeCloud_isHomeCloud;
                        handleAAA.HomeCloud_accesscode=this.HomeCloud_accesscode;
                        handleAAA.HomeCloud_SSL_Port=this.HomeCloud_SSL_Port;
                        handleAAA.PrivateDomain=this.PrivateDomain;
                        handleAAA.PrivateAuthdomain=this.PrivateAuthdomain;
                        handleAAA.PrivateBrand = this.PrivateBrand;
                        handleAAA.PrivateSGURL = this.PrivateSGURL;
                        handleAAA.PrivateSGAreaName = this.PrivateSGAreaName;
                        handleAAA.PrivateOpenIDLogin = this.PrivateOpenIDLogin;
                        handleAAA.PrivateOpenIDRequestTokenReturn = this.PrivateOpenIDRequestTokenReturn;
                        handleAAA.strWorkID = this.strWorkID;
                        handleAAA.strProductFullName = this.strProductFullName;
                        handleAAA.strPanelAPFileName = this.strPanelAPFileName;
                        handleAAA.strProductName = this.strProductName;
                        handleAAA.userID = this.userID;
                        handleAAA.userPassword = this.userPassword;
                        handleAAA.servicePortalURL = this.servicePortalURL;
                        // Private or home-cloud mode prefers PrivateSGURL, but only when it has
                        // non-blank text. Example: isPrivate true with PrivateSGURL "  " trims to
                        // length 0, so the form's own serviceGatewayURL is used.
                        if ((isPrivate || HomeCloud_isHomeCloud) && PrivateSGURL.Trim().Length > 0)
                        {
                            handleAAA.serviceGatewayURL = PrivateSGURL;
                        }
                        else
                        {
                            handleAAA.serviceGatewayURL = this.serviceGatewayURL;
                        }
                        handleAAA.sequenceID = this.sequenceID;
                        handleAAA.stringProgKey = this.stringProgKey;
                        handleAAA.userLanguage = this.userLanguage;
                        // The stored last token (read through GetLTINFO with pcid) is handed over
                        // before requesting, alongside the id and password.
                        handleAAA.lastTokenString=GetLTINFO(pcid); //token
                        handleAAA.stringManufacturer=this.stringManufacturer;
                        handleAAA.stringSystemSerialNumber=this.stringSystemSerialNumber;
                        handleAAA.stringUUID=this.stringUUID;
                        handleAAA.stringProductName = this.stringProductName;
                        handleAAA.eth0MACAddress = this.eth0MACAddress;
                        debugLog("INFO", "tickTimer AAA.requestToken");
                        // Success is signalled only by a non-empty tokenString afterwards; on
                        // failure handleAAA.status carries the code that the retry branch below
                        // inspects.
                        handleAAA.requestToken();
                        if (ShowAllLog)
                            debugLog("INFO", "tickTimer_Tick 1");
                        // First-attempt success: the steps below bring the client from logged-out
                        // to running, and their order matters because rules must be loaded before
                        // initBulkProcess and the scan timers start last.
                        if(handleAAA.tokenString!="")//success
                        {
                            debugLog("INFO","tickTimer_Tick tokenString != null 1");
                            // Setting VALID_TOKEN here stops later ticks from entering the login
                            // block again.
                            stateAAA=STATEAAA.VALID_TOKEN;
                            // Stores whatever gateway URL handleAAA holds after the request, which
                            // is the one chosen above unless requestToken changed it.
                            setServiceGateway(handleAAA.serviceGatewayURL);
                            debugLog("INFO","id/pwd ok, state change to "+this.stateAAA);
                            // The id is encrypted twice, the outer pass with pcid as second
                            // argument, then prefixed with "Encrypt:".
                            encryptedUserID="Encrypt:"+enc.StringEncrypt(enc.StringEncrypt(userID),pcid);
                            //2012/03/15 替換掉 "/" "=" "："避免出現斜線網址
                            encryptedUserID = encryptedUserID.Replace("/", "-");
                            encryptedUserID = encryptedUserID.Replace("=", "_");
                            // The prefix's own colon is replaced too. Example: "Encrypt:ab/c="
                            // becomes "Encrypt_ab-c_".
                            encryptedUserID = encryptedUserID.Replace(":", "_");
                            applyRefereeBonus();
                            // Gets the token straight from handleAAA, so it does not depend on
                            // setToken having run. The ids it collects wait in lostFileList until
                            // both initial scans finish. If it throws, the outer catch skips every
                            // step after it in this branch, although the state is already
                            // VALID_TOKEN.
                            getLostFileList(SURL1.infoRelayURL, handleAAA.tokenString);
                            setToken(handleAAA.tokenString);
                            maxBackupPC=handleAAA.maxBackupPC;
                            // In sync-only mode ("1") backup rules are not loaded and the PC
                            // folder id is set to the fixed value "-10000" instead; sync rules
                            // load in both modes.
                            if (getSyncOnly()!="1")
                                loadBackupRules();
                            else
                                this.setPCFolderID("-10000");
                            loadSyncRules();
                            // Runs after the rule loads above so the bulk process is set up with
                            // them in place.
                            this.initBulkProcess(handleAAA, syncProcess1);
                            if (getSyncOnly()!="1")
                                syncProcess1.getStat();
                            // Failures here are swallowed so they cannot stop the timers from
                            // starting. If copyMySyncFolderSample throws, moveOldSyncFiles is
                            // skipped for this login.
                            try
                            {
                                this.copyMySyncFolderSample();
                                this.moveOldSyncFiles();
                            }catch{}
                            // The backup scan timer runs only outside sync-only mode; the sync
                            // scan timer is started whenever syncScanTimerIsOP is false.
                            if (getSyncOnly()!="1") 
                                backupScanTimer.Enabled = true;
                            if(!syncScanTimerIsOP) syncScanTimer.Start();
                        }
                        else //fail and not offline mode, clear id/pwd
                        {
                            // First request failed: the gateway may be reset and one more request
                            // is made in this same tick before giving up.
                            debugLog("INFO", "tickTimer_Tick tokenString = null 1");
                            // Home-cloud mode keeps its gateway URL for the retry. Every other
                            // mode clears it, both on handleAAA and through setServiceGateway, so
                            // the retry runs with an empty gateway.
                            if (this.HomeCloud_isHomeCloud)
                            {
                                if (ShowAllLog)
                                    debugLog("INFO","tickTimer_Tick isHomeCloud");
                            }
                            else
                            {
                                handleAAA.serviceGatewayURL = "";
                                setServiceGateway("");
                                debugLog("INFO","reset serviceGatewayURL");
                            }

                            // Re-read from storage so the retry uses the stored last token.
                            handleAAA.lastTokenString=GetLTINFO(pcid); //token
                            if (handleAAA.lastTokenString != "")
                                debugLog("INFO", "get lastToken ok!");

                            if(ShowAllLog) debugLog("INFO","tickTimer_Tick requestToken 1 Start");
                            handleAAA.requestToken();
                            if(ShowAllLog) debugLog("INFO","tickTimer_Tick requestToken 1 End");
                            // Retry success performs the same start-up sequence as the first
                            // success branch, with setServiceGateway called before the state
                            // change.
                            if(handleAAA.tokenString!="")//success
                            {
                                if (ShowAllLog)
                                    debugLog("INFO", "tickTimer_Tick tokenString != null 2");
                                setServiceGateway(handleAAA.serviceGatewayURL);
                                
                                stateAAA=STATEAAA.VALID_TOKEN;
                                encryptedUserID="Encrypt:"+enc.StringEncrypt(enc.StringEncrypt(userID),pcid);
                                //2012/03/15 替換掉 "/" "=" "："避免出現斜線網址
                                encryptedUserID = encryptedUserID.Replace("/", "-");
                                encryptedUserID = encryptedUserID.Replace("=", "_");
                                encryptedUserID = encryptedUserID.Replace(":", "_");
                                applyRefereeBonus();
                                getLostFileList(SURL1.infoRelayURL, handleAAA.tokenString);
                                setToken(handleAAA.tokenString);
                                maxBackupPC = handleAAA.maxBackupPC;
                                if (getSyncOnly() != "1")
                                    loadBackupRules();
                                else
                                    this.setPCFolderID("-10000");
                                this.loadSyncRules();
                                this.initBulkProcess(handleAAA, syncProcess1);
                                if (getSyncOnly() != "1")
                                    syncProcess1.getStat();
								
                                try
                                {
                                    this.copyMySyncFolderSample();
                                    this.moveOldSyncFiles();
                                }
                                catch { }
                                if (getSyncOnly() != "1")
                                    backupScanTimer.Enabled = true;
                                if (!syncScanTimerIsOP) syncScanTimer.Start();
                            }
                            else //fail and not offline mode, clear id/pwd
                            {
                                // Both attempts failed. The state stays EMPTY, so the next tick
                                // tries again with whatever credentials remain stored after the
                                // cleanup below.
                                if (ShowAllLog)
                                    debugLog("INFO", "tickTimer_Tick tokenString is null");

                                // Status "2" wipes the stored password and last token. "5" only
                                // logs. "504" or "508" clears only the last token if one existed,
                                // otherwise the password and CurrentUser. Any other status is
                                // logged as a connection problem and nothing is cleared.
                                if (handleAAA.status == "2")
                                {
                                    debugLog("INFO", "id/pwd fail(2) , reset pwd to null");
                                    try
                                    {
                                        RK7 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"),Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                                        RK7.SetValue("USERPASSWORD", "");
                                        // clearLTINFO runs while RK7 is still open; any exception
                                        // in this block is logged here and does not reach the
                                        // outer catch.
                                        clearLTINFO();
                                        RK7.Close();
                                    }
                                    catch
                                    {
                                        debugLog("ERROR", "Unexpected Registry key error.");
                                    }
                                }
                                else if (handleAAA.status == "5")
                                {
                                    debugLog("INFO", "login fail(5)");
                                }
                                else if (handleAAA.status == "504" || handleAAA.status == "508")
                                {
                                    debugLog("INFO", "id/pwd fail(504 or 508)");
                                    // With a last token present, only that token is dropped, so
                                    // the next tick can try the id and password again. Without
                                    // one, the password and CurrentUser are blanked.
                                    if (handleAAA.lastTokenString!="")
                                    {
                                        clearLTINFO();
                                    }
                                    else
                                    {
                                        // Unlike the status "2" branch this has no local try, so a
                                        // registry failure here lands in the outer catch.
                                        RK7 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"),Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                                        RK7.SetValue("USERPASSWORD", "");
                                        RK7.SetValue("CurrentUser", "");
                                        RK7.Close();
                                    }
                                }
                                else
                                {
                                    debugLog("ERROR", "Unexpected Error: Unable to connect to internet.");
                                }
                            }
                        }
                    }
                }
                //recover (from token entry to id/pwd entry) when token is empty
                if(getToken(false)=="")
                {
                    // Checked on every tick, whichever branch ran above, so a token emptied
                    // elsewhere returns the form to EMPTY and the next tick re-enters the login
                    // block.
                    stateAAA=STATEAAA.EMPTY;
                }
                // Any value but "1" means backup is off. The timer is re-armed and the tick ends
                // before backup-now and lost-file processing.
                if (setting_backupEnable != "1")
                {
                    tickTimer.Enabled = true;
                    tickTimer.Start();
                    return;
                }
                if(stateAAA==STATEAAA.VALID_TOKEN)
                {
                    //-------------- process back up now
                    if (getHasBackupNowItem()=="1")
                    {
                        // The flag is cleared before the items are read and processed; afterwards
                        // every value under the BackupNow key is deleted in one pass.
                        setHasBackupNowItem("0");
                        string[] backupNowItems = this.findBackupNowItems();
                        debugLog("INFO","HasBackupNowItem has " + Convert.ToString(backupNowItems.Length) + " items");
                        // Walks the value names from last to first. Example: names [a, b, c] are
                        // processed as c, b, a, each with the "timer" source tag.
                        for (int i = backupNowItems.Length-1; i >= 0; i--)
                        {
                            debugLog("INFO","Process backup now item:" + backupNowItems[i]);
                            this.processNow(backupNowItems[i], true, "timer");
                        }
                        deleteBackupNowItems();
                    }
                    // Lost files are reported only once both initial scans have completed. The
                    // list is then emptied, so each fetched id is sent once; a failed send is not
                    // retried because setClientUnrecoverableFile swallows errors.
                    if (isInitBackupScanCompleted && isInitSyncScanCompleted)
                    {
                        foreach(String unrecoverableFile in lostFileList)
                        {
                            debugLog("INFO", "setClientUnRe:" + unrecoverableFile);
                            setClientUnrecoverableFile(unrecoverableFile);
                        }
                        lostFileList.Clear();
                    }
                }
            }
            catch (Exception err)
            {
                // Any exception in the tick is logged with message, source and stack trace, and
                // execution falls through to the re-arm below so the cycle continues.
                debugLog("INFO", "timetick error " + err.Message + " " + err.Source + " " + err.StackTrace);
            }
            // Normal re-arm point, reached after success, after any failure branch, and after a
            // caught exception.
            tickTimer.Enabled = true;
            tickTimer.Start();
            debugLog("INFO","tickTimer_Tick end");
        }

        /// <summary>
        /// Reports one file id to the info-relay service using the current token and userID. The
        /// XML body is built by plain concatenation, and the response is not inspected. Any
        /// exception, including one from postData or a null handleAAA, is swallowed, so the caller
        /// never learns whether the report reached the server.
        /// </summary>
        private void setClientUnrecoverableFile(String fileID)
        {
            String reqXML;
            String resp;
            XmlDocument xmlDoc = new XmlDocument();
            try
            {
                reqXML = "<setclientunrecoverablefiles>" +
                   "<token>" + handleAAA.tokenString + "</token>" +
                   "<userid>" + userID + "</userid>" +
                   "<fileid>" + fileID + "</fileid>" + 
                   "</setclientunrecoverablefiles>";
                resp = this.postData(SURL1.infoRelayURL + "/file/setclientunrecoverablefiles/", reqXML);
                return;
            }
            catch
            {
            }            
        }

        /// <summary>
        /// Asks the info-relay service for the user's lost files and appends each returned id to
        /// lostFileList. Nothing here catches exceptions; a failing post or malformed XML
        /// propagates to tickTimer_Tick's outer catch.
        /// </summary>
        private void getLostFileList(String infoRelayURL, String tokenString)
        {
            debugLog("INFO", "aa information");
            XmlDocument xmlDoc = new XmlDocument();
            XmlNodeList nodes;
            String reqXML = "<?xml version=\"1.0\" encoding=\"utf-8\" ?>" + "<getlostfiles>" +
                "<userid>" + userID + "</userid>" +
                "<token>" + tokenString + "</token>" +
                "</getlostfiles>";
            String resp = this.postData(infoRelayURL + "/file/getlostfiles/", reqXML);
            // Success is detected by a plain substring search. A response without the exact text
            // "<status>0</status>" returns early and leaves lostFileList untouched.
            if (resp.IndexOf("<status>0</status>") == -1) return; //failed!!
            xmlDoc.LoadXml(resp);
            // Selects the document's root element when it is named getlostfiles. Under any other
            // root name the list is empty, Item(0) is null and the next line throws.
            nodes = xmlDoc.SelectNodes("getlostfiles");
            xmlDoc = null;

            XmlNodeList fileNode = nodes.Item(0).SelectNodes("file");

            for (int j = 0; j <= fileNode.Count - 1; j++)
            {
                // Takes the text of the first id child of each file element. There is no
                // de-duplication, so an id already in lostFileList is added again.
                lostFileList.Add(fileNode.Item(j).SelectNodes("id").Item(0).InnerText);
            }
        }

        /// <summary>
        /// Recursively copies source into target, creating target when missing and overwriting
        /// files with the same name. Files already in target that are not in source are left in
        /// place. Exceptions from any file or folder propagate to the caller.
        /// </summary>
        public static void CopyAll(DirectoryInfo source, DirectoryInfo target)
        {
            if (!Directory.Exists(target.FullName))
            {
                Directory.CreateDirectory(target.FullName);
            }

            // Copy each file into the new directory.
            foreach (FileInfo fi in source.GetFiles())
            {
                fi.CopyTo(Path.Combine(target.ToString(), fi.Name), true);
            }

            // Copy each subdirectory using recursion.
            foreach (DirectoryInfo diSourceSubDir in source.GetDirectories())
            {
                // CreateSubdirectory returns the existing folder when one with that name is
                // already there, so merging into a populated tree does not fail.
                DirectoryInfo nextTargetSubDir =
                    target.CreateSubdirectory(diSourceSubDir.Name);
                CopyAll(diSourceSubDir, nextTargetSubDir);
            }
        }

        /// <summary>
        /// Moves the contents of a previously configured sync folder into mainSyncFolderPath. The
        /// old path is read under the CurrentUser key, and the change sequence is written under the
        /// userID key on every call. The move runs only when the old folder exists and differs from
        /// the new path. Any exception is logged and ends the method.
        /// </summary>
        private void moveOldSyncFiles()
        {
            try
            {
                string CurrentUser = getCurrentUser();
                Microsoft.Win32.RegistryKey RK15 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + CurrentUser + "\\BackupSetting"));
                string oldValue = (string)RK15.GetValue("OldMySyncFolderPath");
                // Strips a single trailing backslash. Example: "D:\Sync\" becomes "D:\Sync". A
                // null or empty value is left alone, and Directory.Exists then returns false for
                // it, ending the method below.
                if(!string.IsNullOrEmpty(oldValue))
                    if (oldValue.EndsWith("\\")) oldValue = oldValue.Substring(0, oldValue.Length-1);

                // reset seq
                Microsoft.Win32.RegistryKey RK16 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\ChangeSeq"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                // Written before the existence checks, so the MySyncFolder sequence is reset on
                // every call even when no move follows.
                RK16.SetValue("MySyncFolder", lastChangeSeq);
                RK16.Close();
                RK16 = null;

                string oldFolderPath = oldValue;
                if (!Directory.Exists(oldFolderPath))
                {
                    debugLog("INFO", "move MySyncFolder exit. oldPath not Exists.");
                    return;
                }
                DirectoryInfo tmpOldFolder = new DirectoryInfo(oldFolderPath);
                DirectoryInfo tmpNewFolder = new DirectoryInfo(mainSyncFolderPath);
                // Compared after ToLower, so paths differing only in letter case count as the same
                // folder and nothing is moved.
                if (oldFolderPath.ToLower() == mainSyncFolderPath.ToLower())
                {
                    debugLog("INFO", "move MySyncFolder exit. oldPath = newPath");
                    return;
                }
                // delete old state
                try
                {
                    // Mirror state lives under mirrorFolderPath with the drive colon removed.
                    // Example: "D:\Sync" maps to mirrorFolderPath + "\D\Sync". Each delete has its
                    // own try, so a missing mirror folder does not stop the move.
                    Directory.Delete(mirrorFolderPath + "\\" + oldFolderPath.Replace(":", ""), true);
                }catch{}
                try
                {
                    Directory.Delete(mirrorFolderPath + "\\" + mainSyncFolderPath.Replace(":", ""), true);
                }catch{}
                // move files
                CopyAll(tmpOldFolder, tmpNewFolder);

                // The old folder goes to the Recycle Bin rather than being deleted outright, and
                // only error dialogs are shown.
                Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(oldFolderPath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin);

                // Cleared only after the copy and the recycle step succeeded. If either throws,
                // the old path stays recorded and the next call attempts the move again.
                RK15.SetValue("OldMySyncFolderPath", "");
                RK15.Close();
                RK15 = null;
                debugLog("INFO", "move MySyncFolder ok! from "+oldFolderPath +" to "+mainSyncFolderPath);
            }
            catch (Exception err)
            {
                debugLog("ERROR", "move old MySyncFolder error:" + err.Message);
            }
        }

        /// <summary>
        /// Loads UI strings once: the work runs only while languageString is null. The table is
        /// created before loading, so if loadString or replaceLanguage throws, the table stays
        /// non-null and later calls do not retry. The folder name is the language lower-cased with
        /// underscores turned into hyphens, for example "zh_TW" becomes "zh-tw".
        /// </summary>
        private void LoadLanguageString()
        {
            try
            {
                if (languageString == null)
                {
                    languageString = new Hashtable();
                    userLanguage = LanguageSetCheck();
                    string forlderName = userLanguage.ToLower().Replace("_","-");
                    loadString(forlderName);
                    replaceLanguage();
                }
            }
            catch (Exception err)
            {
                debugLog("ERROR", "LoadLanguageString fail! current locale=" + userLanguage+"  ERR:"+err.Message);
                return;
            }
            // Reached both after a fresh load and when the strings were already loaded.
            debugLog("INFO", "LoadLanguageString ok! current locale=" + userLanguage);
        }

        /// <summary>
        /// Creates the sync-folder shortcut under ApplicationData plus strProductFullName,
        /// targeting mainSyncFolderPath, then copies it into the user's Links folder unless
        /// getNoNeedWin7ShortCut returns "1". The display name depends on PrivateShortCutName and
        /// home-cloud mode. Errors are logged, not thrown.
        /// </summary>
        private void createMySyncFolderShortCut()
        {
            try
            {
                string value ;
                string HomeCloud_SDName = "";
                Microsoft.Win32.RegistryKey RK14;
                RK14 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));
                value = (string)RK14.GetValue("CreateMySyncFolderShortcut");
                RK14.Close();
                RK14 = null;

                // In home-cloud mode the SDName value is read for the name suffix; a missing value
                // defaults to "".
                if (HomeCloud_isHomeCloud)
                {
                    RK14 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\"));
                    HomeCloud_SDName = (string)RK14.GetValue("SDName", "");
                    RK14.Close();
                    RK14 = null;
                }

                IWshRuntimeLibrary.WshShellClass WshShell = new IWshRuntimeLibrary.WshShellClass();
                String PrivateShortCutShowName="";
                // Name choice: an empty PrivateShortCutName uses strProductFullName. "WORDING"
                // uses the localized title, falling back to the literal PrivateShortCutName. Any
                // other value is used as given.
                if (string.IsNullOrEmpty(this.PrivateShortCutName))
                {
                    PrivateShortCutShowName = strProductFullName;
                }
                else
                {
                    if (this.PrivateShortCutName == "WORDING")
                    {
                        try
                        {
                            PrivateShortCutShowName = replaceLanguage_GetWording("FormGetAccount_Label_Title");
                        }
                        catch { }
                        // A missing or blank wording leaves the name as the text "WORDING", giving
                        // a shortcut named WORDING.lnk.
                        if (PrivateShortCutShowName.Trim().Length==0)
                        {
                            PrivateShortCutShowName = PrivateShortCutName;
                        }
                    }
                    else
                    {
                        PrivateShortCutShowName = this.PrivateShortCutName;
                    }
                }

                if (this.HomeCloud_isHomeCloud)
                {
                    // Example: name "X" with SDName "Box" gives "X(Box)"; an empty SDName gives
                    // "X()". The full name is also stored as SDFullName.
                    PrivateShortCutShowName = PrivateShortCutShowName + "(" + HomeCloud_SDName + ")";
                    // Save the full shortcut name to the registry
                    RK14 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                    RK14.SetValue("SDFullName", PrivateShortCutShowName);
                    RK14.Close();
                    RK14 = null;
                }


                IWshRuntimeLibrary.IWshShortcut Shortcut;
                String shortCutPath="";
                // A blank name falls back to MySyncFolder.lnk inside the product's ApplicationData
                // folder.
                if (PrivateShortCutShowName.Trim() == "")
                    shortCutPath = (Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\" + strProductFullName + "\\MySyncFolder.lnk");
                else
                    shortCutPath = (Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\" + strProductFullName + "\\" + PrivateShortCutShowName + ".lnk");

                debugLog("INFO","create shortcut shortCutPath:"+shortCutPath);
                // CreateShortcut opens the .lnk at this path whether or not it exists yet, and
                // Save writes it, replacing any earlier shortcut of the same name.
                Shortcut = (IWshRuntimeLibrary.IWshShortcut)WshShell.CreateShortcut(shortCutPath);
                Shortcut.TargetPath = mainSyncFolderPath;
                if (PrivateShortCutShowName.Trim().Length == 0)
                {
                    Shortcut.Description = "BRIVERIA WebStorage MySyncFolder";
                }
                else
                {
                    Shortcut.Description = PrivateShortCutShowName;
                }
                // Icon priority: PIC\SyncFolderBlue.ico, then an icon named after
                // PrivateShortCutName, then PIC\logo.ico. The last option,
                // ICON\SyncFolderBlue.ico, is used without checking that it exists.
                if (System.IO.File.Exists(programPath + "\\PIC\\SyncFolderBlue.ico"))
                {
                    Shortcut.IconLocation = programPath + "\\PIC\\SyncFolderBlue.ico";
                }
                else if (System.IO.File.Exists(programPath + "\\PIC\\" + PrivateShortCutName + ".ico"))
                {
                    Shortcut.IconLocation = programPath + "\\PIC\\" + PrivateShortCutName + ".ico";
                }
                else if (System.IO.File.Exists(programPath + "\\PIC\\logo.ico"))
                {
                    Shortcut.IconLocation = programPath + "\\PIC\\logo.ico";
                }
                else
                {
                    Shortcut.IconLocation = programPath + "\\ICON\\SyncFolderBlue.ico";
                }
                Shortcut.Save();

                string qlTargetPath = "";
                try
                {
                    // The Links folder is the sibling of the Personal folder. Example:
                    // "C:\Users\name\Documents" gives "C:\Users\name\Links". On failure the path
                    // stays "", Directory.Exists returns false and the copy is skipped.
                    qlTargetPath = System.IO.Path.GetDirectoryName(System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)) + "\\Links";
                }
                catch { }

                if (System.IO.Directory.Exists(qlTargetPath))
                {
                    // In the Links folder the custom name is kept only in private or home-cloud
                    // mode; otherwise the copy is always named MySyncFolder.lnk, overwriting any
                    // existing one.
                    if (getNoNeedWin7ShortCut()!="1")
                    {
                        if (PrivateShortCutShowName.Trim() == "")
                            System.IO.File.Copy(shortCutPath, qlTargetPath + "\\MySyncFolder.lnk", true);
                        else
                        {
                            if (this.isPrivate || this.HomeCloud_isHomeCloud)
                                System.IO.File.Copy(shortCutPath, qlTargetPath + "\\" + PrivateShortCutShowName + ".lnk", true);
                            else
                                System.IO.File.Copy(shortCutPath, qlTargetPath + "\\MySyncFolder.lnk", true);
                        }
                    } 
                }

            }
            catch (Exception err)
            {
                debugLog("ERROR", "create shortcut error:" + err.Message);
            }

        }

        /// <summary>
        /// Removes the team-folder shortcut from the user's Links folder only; the copy under
        /// ApplicationData is not touched. Naming follows createTeamFolderShortCut, so the file
        /// deleted is the one that method placed there. Errors are logged, not thrown.
        /// </summary>
        private void deleteTeamFolderShortCut()
        {
            try
            {
                string value;
                Microsoft.Win32.RegistryKey RK14 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));
                value = (string)RK14.GetValue("CreateTeamFolderShortcut");
                RK14.Close();
                RK14 = null;

                IWshRuntimeLibrary.WshShellClass WshShell = new IWshRuntimeLibrary.WshShellClass();


                String PrivateShortCutShowName = "Team Folder";
                String PrivateShortCutShowDefaultName = "";

                try
                {
                    PrivateShortCutShowDefaultName = replaceLanguage_GetWording("team_folder_file_explorer");
                }
                catch { }

                // Outside "WORDING" mode the name is always "Team Folder"; in that mode the
                // localized wording is used unless it is blank.
                if (this.PrivateShortCutName =="WORDING")
                {
                    try
                    {
                        PrivateShortCutShowDefaultName = replaceLanguage_GetWording("team_folder_file_explorer");
                    }
                    catch { }
                    if (PrivateShortCutShowDefaultName.Trim().Length == 0)
                    {
                        PrivateShortCutShowDefaultName = PrivateShortCutShowName;
                    }
                }
                else
                {
                    PrivateShortCutShowDefaultName = PrivateShortCutShowName;
                }


                string qlTargetPath = System.IO.Path.GetDirectoryName(System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)) + "\\Links";
                // File.Delete does not throw when the shortcut is absent, so deleting an already
                // removed shortcut is harmless.
                if (System.IO.Directory.Exists(qlTargetPath))
                {
                    if (PrivateShortCutShowDefaultName.Trim() == "")
                        System.IO.File.Delete(qlTargetPath + "\\" + PrivateShortCutShowName + ".lnk");
                    else
                    {
                        // Only private mode uses the resolved name. Example: isPrivate false
                        // always deletes "Team Folder.lnk".
                        if (this.isPrivate)
                            System.IO.File.Delete(qlTargetPath + "\\" + PrivateShortCutShowDefaultName + ".lnk");
                        else
                            System.IO.File.Delete(qlTargetPath + "\\" + PrivateShortCutShowName + ".lnk");
                    }
                }

            }
            catch (Exception err)
            {
                debugLog("ERROR", "Delete TeamFolderShortCutDefaultName shortcut error:" + err.Message);
            }
        }

        /// <summary>
        /// Creates the team-folder shortcut under ApplicationData plus ProductFullName(), targeting
        /// mainLocalTeamFolderPath, and copies it into the Links folder unless
        /// getNoNeedWin7ShortCut returns "1". Errors are logged, not thrown.
        /// </summary>
        private void createTeamFolderShortCut()
        {
            try
            {
                IWshRuntimeLibrary.WshShellClass WshShell = new IWshRuntimeLibrary.WshShellClass();
                String PrivateShortCutShowName = "Team Folder";
                String PrivateShortCutShowDefaultName = "";
                try
                {
                    PrivateShortCutShowDefaultName = replaceLanguage_GetWording("team_folder_file_explorer");
                }
                catch { }

                // Outside "WORDING" mode the name is always "Team Folder"; in that mode the
                // localized wording is used, with "Team Folder" as the fallback when blank.
                if (this.PrivateShortCutName == "WORDING")
                {
                    try
                    {
                        PrivateShortCutShowDefaultName = replaceLanguage_GetWording("team_folder_file_explorer");
                    }
                    catch { }
                    if (PrivateShortCutShowDefaultName.Trim().Length == 0)
                    {
                        PrivateShortCutShowDefaultName = PrivateShortCutShowName;
                    }
                }
                else
                {
                    PrivateShortCutShowDefaultName = PrivateShortCutShowName;
                }


                IWshRuntimeLibrary.IWshShortcut Shortcut;
                String shortCutPath = "";
                if (PrivateShortCutShowDefaultName.Trim() == "")
                {
                    shortCutPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\" + ProductFullName() + "\\" + PrivateShortCutShowName + ".lnk";
                }
                else
                {
                    shortCutPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\" + ProductFullName() + "\\" + PrivateShortCutShowDefaultName + ".lnk";
                }
                Shortcut = (IWshRuntimeLibrary.IWshShortcut)WshShell.CreateShortcut(shortCutPath);
                Shortcut.TargetPath = mainLocalTeamFolderPath;

                if (PrivateShortCutShowDefaultName.Trim().Length == 0)
                {
                    Shortcut.Description = "BRIVERIA WebStorage "+PrivateShortCutShowName;
                }
                else
                {
                    Shortcut.Description = PrivateShortCutShowDefaultName;
                }
                // Icon priority: PIC\circle.ico, then PIC\<PrivateShortCutName>.ico, then
                // PIC\logo.ico, and finally ICON\circle.ico without an existence check.
                if (System.IO.File.Exists(programPath + "\\PIC\\circle.ico"))
                {
                    Shortcut.IconLocation = programPath + "\\PIC\\circle.ico";
                }
                else if (System.IO.File.Exists(programPath + "\\PIC\\" + PrivateShortCutName + ".ico"))
                {
                    Shortcut.IconLocation = programPath + "\\PIC\\" + PrivateShortCutName + ".ico";
                }
                else if (System.IO.File.Exists(programPath + "\\PIC\\logo.ico"))
                {
                    Shortcut.IconLocation = programPath + "\\PIC\\logo.ico";
                }
                else
                {
                    Shortcut.IconLocation = programPath + "\\ICON\\circle.ico";
                }
                Shortcut.Save();

                string qlTargetPath = System.IO.Path.GetDirectoryName(System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)) + "\\Links";
                if (System.IO.Directory.Exists(qlTargetPath))
                {
                    if (getNoNeedWin7ShortCut() != "1")
                    {
                        if (PrivateShortCutShowDefaultName.Trim() == "")
                            System.IO.File.Copy(shortCutPath, qlTargetPath + "\\" + PrivateShortCutShowName + ".lnk", true);
                        else
                        {
                            // The Links copy uses the resolved name only in private mode, not in
                            // home-cloud mode. This must stay in step with
                            // deleteTeamFolderShortCut, which deletes by the same rule.
                            if (this.isPrivate)
                                System.IO.File.Copy(shortCutPath, qlTargetPath + "\\" + PrivateShortCutShowDefaultName + ".lnk", true);
                            else
                                System.IO.File.Copy(shortCutPath, qlTargetPath + "\\" + PrivateShortCutShowName + ".lnk", true);
                        }
                    }
                }
            }
            catch (Exception err)
            {
                debugLog("ERROR", "create TeamFolderShortCutDefaultName shortcut error:" + err.Message);
            }
        }

        /// <summary>
        /// Same flow as createTeamFolderShortCut for the project space: default name "Project
        /// Space", wording key project_space_file_explorer, target mainLocalBusinessFolderPath. The
        /// icon chain starts at PIC\projectspace.ico.
        /// </summary>
        private void createBusinessFolderShortCut()
        {
            try
            {
                IWshRuntimeLibrary.WshShellClass WshShell = new IWshRuntimeLibrary.WshShellClass();
                String PrivateShortCutShowName = "Project Space";
                String PrivateShortCutShowDefaultName = "";
                try
                {
                    PrivateShortCutShowDefaultName = replaceLanguage_GetWording("project_space_file_explorer");
                }
                catch { }

                // Outside "WORDING" mode the name is always "Project Space"; in that mode the
                // wording is used unless blank.
                if (this.PrivateShortCutName == "WORDING")
                {
                    try
                    {
                        PrivateShortCutShowDefaultName = replaceLanguage_GetWording("project_space_file_explorer");
                    }
                    catch { }
                    if (PrivateShortCutShowDefaultName.Trim().Length == 0)
                    {
                        PrivateShortCutShowDefaultName = PrivateShortCutShowName;
                    }
                }
                else
                {
                    PrivateShortCutShowDefaultName = PrivateShortCutShowName;
                }


                IWshRuntimeLibrary.IWshShortcut Shortcut;
                String shortCutPath = "";
                if (PrivateShortCutShowDefaultName.Trim() == "")
                {
                    shortCutPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\" + ProductFullName() + "\\" + PrivateShortCutShowName + ".lnk";
                }
                else
                {
                    shortCutPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\" + ProductFullName() + "\\" + PrivateShortCutShowDefaultName + ".lnk";
                }
                Shortcut = (IWshRuntimeLibrary.IWshShortcut)WshShell.CreateShortcut(shortCutPath);
                Shortcut.TargetPath = mainLocalBusinessFolderPath;

                if (PrivateShortCutShowDefaultName.Trim().Length == 0)
                {
                    Shortcut.Description = "BRIVERIA WebStorage " + PrivateShortCutShowName;
                }
                else
                {
                    Shortcut.Description = PrivateShortCutShowDefaultName;
                }
                if (System.IO.File.Exists(programPath + "\\PIC\\projectspace.ico"))
                {
                    Shortcut.IconLocation = programPath + "\\PIC\\projectspace.ico";
                }
                else if (System.IO.File.Exists(programPath + "\\PIC\\" + PrivateShortCutName + ".ico"))
                {
                    Shortcut.IconLocation = programPath + "\\PIC\\" + PrivateShortCutName + ".ico";
                }
                else if (System.IO.File.Exists(programPath + "\\PIC\\logo.ico"))
                {
                    Shortcut.IconLocation = programPath + "\\PIC\\logo.ico";
                }
                else
                {
                    Shortcut.IconLocation = programPath + "\\ICON\\projectspace.ico";
                }
                Shortcut.Save();

                string qlTargetPath = System.IO.Path.GetDirectoryName(System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)) + "\\Links";
                if (System.IO.Directory.Exists(qlTargetPath))
                {
                    if (getNoNeedWin7ShortCut() != "1")
                    {
                        if (PrivateShortCutShowDefaultName.Trim() == "")
                            System.IO.File.Copy(shortCutPath, qlTargetPath + "\\" + PrivateShortCutShowName + ".lnk", true);
                        else
                        {
                            // The Links copy uses the resolved name only in private mode;
                            // otherwise it is named "Project Space.lnk".
                            if (this.isPrivate)
                                System.IO.File.Copy(shortCutPath, qlTargetPath + "\\" + PrivateShortCutShowDefaultName + ".lnk", true);
                            else
                                System.IO.File.Copy(shortCutPath, qlTargetPath + "\\" + PrivateShortCutShowName + ".lnk", true);
                        }
                    }
                }
            }
            catch (Exception err)
            {
                debugLog("ERROR", "create BusinessFolderShortCutDefaultName shortcut error:" + err.Message);
            }
        }

        /// <summary>
        /// Creates the collaboration-folder shortcut, targeting mainLocalCollaborationPath, under
        /// ApplicationData plus strProductFullName. It copies the shortcut into Links unless
        /// getNoNeedWin7ShortCut returns "1". A CreateCollaborationShortcut registry value of "0"
        /// stops it before any file is written.
        /// </summary>
        private void createCollaborationFolderShortCut()
        {
            try
            {
                string value;
                Microsoft.Win32.RegistryKey RK14 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));
                value = (string)RK14.GetValue("CreateCollaborationShortcut");
                RK14.Close();
                RK14 = null;

                IWshRuntimeLibrary.WshShellClass WshShell = new IWshRuntimeLibrary.WshShellClass();
                
                String PrivateShortCutShowName = "Collaboration Folder";
                String PrivateShortCutShowDefaultName = "";
                try
                {
                    PrivateShortCutShowDefaultName = replaceLanguage_GetWording("collaboration_folder_file_explorer");
                }
                catch { }

                if (this.PrivateShortCutName == "WORDING")
                {
                    try
                    {
                        PrivateShortCutShowDefaultName = replaceLanguage_GetWording("collaboration_folder_file_explorer");
                    }
                    catch { }
                    if (PrivateShortCutShowDefaultName.Trim().Length == 0)
                    {
                        PrivateShortCutShowDefaultName = PrivateShortCutShowName;
                    }
                }
                else
                {
                    PrivateShortCutShowDefaultName = PrivateShortCutShowName;
                }

                IWshRuntimeLibrary.IWshShortcut Shortcut;
                String shortCutPath = "";
                // Only the exact value "0" opts out; a missing value (null) or any other text goes
                // on to create the shortcut.
                if (value !=null) if (value == "0") return;
                if (PrivateShortCutShowDefaultName.Trim() == "")
                {
                    shortCutPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\" + strProductFullName + "\\" + PrivateShortCutShowName + ".lnk";
                }
                else
                {
                    shortCutPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\" + strProductFullName + "\\" + PrivateShortCutShowDefaultName + ".lnk";
                }
                Shortcut = (IWshRuntimeLibrary.IWshShortcut)WshShell.CreateShortcut(shortCutPath);

                Shortcut.TargetPath = mainLocalCollaborationPath;

                if (PrivateShortCutShowDefaultName.Trim().Length == 0)
                {
                    Shortcut.Description = "BRIVERIA WebStorage " + PrivateShortCutShowName;
                }
                else
                {
                    Shortcut.Description = PrivateShortCutShowDefaultName;
                }

                // Icon priority: PIC\collaboration_entrance.ico, then
                // PIC\<PrivateShortCutName>.ico, then PIC\logo.ico, and finally
                // ICON\collaboration_entrance.ico without an existence check.
                if (System.IO.File.Exists(programPath + "\\PIC\\collaboration_entrance.ico"))
                {
                    Shortcut.IconLocation = programPath + "\\PIC\\collaboration_entrance.ico";
                }
                else if (System.IO.File.Exists(programPath + "\\PIC\\" + PrivateShortCutName + ".ico"))
                {
                    Shortcut.IconLocation = programPath + "\\PIC\\" + PrivateShortCutName + ".ico";
                }
                else if (System.IO.File.Exists(programPath + "\\PIC\\logo.ico"))
                {
                    Shortcut.IconLocation = programPath + "\\PIC\\logo.ico";
                }
                else
                {
                    Shortcut.IconLocation = programPath + "\\ICON\\collaboration_entrance.ico";
                }

                Shortcut.Save();

                string qlTargetPath = System.IO.Path.GetDirectoryName(System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)) + "\\Links";
                if (System.IO.Directory.Exists(qlTargetPath))
                {
                    if (getNoNeedWin7ShortCut() != "1")
                    {
                        if (PrivateShortCutShowDefaultName.Trim() == "")
                            System.IO.File.Copy(shortCutPath, qlTargetPath + "\\" + PrivateShortCutShowName + ".lnk", true);
                        else
                        {
                            // The Links copy uses the resolved name only in private mode;
                            // otherwise it is named "Collaboration Folder.lnk".
                            if (this.isPrivate)
                                System.IO.File.Copy(shortCutPath, qlTargetPath + "\\" + PrivateShortCutShowDefaultName + ".lnk", true);
                            else
                                System.IO.File.Copy(shortCutPath, qlTargetPath + "\\" + PrivateShortCutShowName + ".lnk", true);
                        }
                    }
                }
            }
            catch (Exception err)
            {
                debugLog("ERROR", "create CollaborationShortCutDefaultName shortcut error:" + err.Message);
            }
        }

        /// <summary>
        /// Returns the value names under the user's BackupNow key; each name is passed to
        /// processNow as one item. On any exception it returns the initial one-element array, whose
        /// only entry is null.
        /// </summary>
        private String[] findBackupNowItems()
        {
            string[] itemNames = new string[1];
            try
            {
                Microsoft.Win32.RegistryKey RK15 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupNow"));
                itemNames = RK15.GetValueNames();
                RK15.Close();
                RK15 = null;
            }
            catch
            {
            }
            return itemNames;
        }

        /// <summary>
        /// Deletes every value under the user's BackupNow key, which must be opened writable. If a
        /// delete throws, the loop stops and the remaining values stay for a later call; the error
        /// is swallowed.
        /// </summary>
        private void deleteBackupNowItems()
        {
            string[] itemNames = new string[1];
            try
            {
                Microsoft.Win32.RegistryKey RK15 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupNow"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                itemNames = RK15.GetValueNames();
                for (int i = 0; i < itemNames.Length; i++)
                {
                    RK15.DeleteValue(itemNames[i]);
                }
                RK15.Close();
                RK15 = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Reads USERID from the product's current-user key and decodes it with pcid through
        /// RegistryDecode. Any exception, from the key access or the decoding, yields "".
        /// </summary>
        private string GetUid(string pcid)
        {
            try
            {
                Microsoft.Win32.RegistryKey RK8 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"));
                string userid = RegistryDecode(pcid, (string)RK8.GetValue("USERID"));
                return userid;
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// Same as GetUid for USERPASSWORD: decoded with pcid, and "" on any exception, which makes
        /// the tick skip login.
        /// </summary>
        private string GetPwd( string pcid )
        {
            try
            {
                Microsoft.Win32.RegistryKey RK8 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"));
                string password = RegistryDecode(pcid, (string)RK8.GetValue("USERPASSWORD") );
                return password;
            }
            catch
            {
                return "";
            }
        }
	}
}
