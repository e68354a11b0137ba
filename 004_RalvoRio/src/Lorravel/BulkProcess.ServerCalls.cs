/*
 * Talks to the sync server through XML posts and keeps per-user state as string values under the
 * current user's registry. getAccountInfo fills the quota and upload-extension filter fields from
 * a getinfo reply. deleteFolderFile and MoveFolderFile build remove and move requests, using the
 * shared token and scrip fields. downloadFileFromWeb streams a URL into a local file using proxy
 * settings from the registry, and reports progress through registry values and the tooltip. The
 * registry helpers build every key path from userID, so it must be set before they run, and
 * several of them let exceptions reach the caller.
 */
#pragma warning disable 1591

namespace RalvoRio.Lorravel
{
    using System;
    using System.Xml;
    using System.IO;
    using System.Threading;
    using System.Diagnostics;

    using System.Net;
    using System.Security.Cryptography;
    using System.Net.NetworkInformation;
    using Microsoft.Win32;

    using System.Drawing;
    using Obsaza.Utility;

    using IWshRuntimeLibrary;

    internal partial class BulkProcess
    {
        #region Public Functions
        /// <summary>
        /// Posts a getinfo request and reads the reply, which must have a getinfo root element
        /// holding a status child. A status other than "0" is logged and the method returns with no
        /// field changed. Any failure while parsing ends in one of the two catches, and both clear
        /// tokenString. deleteFolderFile and MoveFolderFile return early while the token is empty.
        /// </summary>
        public void getAccountInfo()
        {
            string mXML;
            string rxml;
            XmlDocument oXML = new XmlDocument();
            try
            {
                // The date is written year, month and day in that order. The "/" in a custom
                // format string becomes the current culture's date separator.
                mXML = "<getinfo><token>" + tokenString + "</token><userid>" + userID + "</userid><time>" + DateTime.Now.ToString("yyyy/MM/dd") + "</time></getinfo>";
                rxml = this.postData(SURL1.ServiceGatewayURL + "/member/getinfo/", mXML, true);
                
                oXML.LoadXml(rxml);

                // Called on the document, SelectNodes("getinfo") only matches a root element of
                // that name. If the root differs, Item(0) is null and the next line throws, which
                // the outer catch handles.
                XmlNodeList oXML1 = oXML.SelectNodes("getinfo");

                string oXML2 = oXML1.Item(0).SelectSingleNode("status").InnerText;
                if (oXML2 != "0")
                {
                    debugLog("Error", "BulkProcess getAccountInfo: Server return " + oXML2);
                    return;
                }

                XmlNodeList oXML1a = oXML1.Item(0).SelectNodes("package");

                // usedcapacity is read from the getinfo element, while capacity is read from under
                // its package child. Convert.ToInt32 throws on text that is not an integer or is
                // out of int range. usedQuota is assigned first, so a failure on capacity leaves
                // usedQuota updated and packageQuota unchanged.
                usedQuota = Convert.ToInt32(oXML1.Item(0).SelectNodes("usedcapacity").Item(0).InnerText);
                packageQuota = Convert.ToInt32(oXML1a.Item(0).SelectNodes("capacity").Item(0).InnerText);
                
                try
                {
                    // A missing featurelist or feature element lands in this inner catch. The
                    // quota fields have already been stored by then, but the token is still
                    // cleared.
                    XmlNodeList xn1 = oXML1a.Item(0).SelectNodes("featurelist");

                    XmlNodeList xnItemList = xn1.Item(0).SelectNodes("feature");

                     // Stops at the first feature named UploadableFileExtension whose enable
                     // attribute is "1". Only that feature's first property child is examined, so
                     // one call sets at most one of the two lists. A feature without a name or
                     // enable attribute makes GetNamedItem return null and throws here.
                     foreach (XmlNode xn2 in xnItemList)
                     {
                         if (xn2.Attributes.GetNamedItem("name").Value == "UploadableFileExtension" && xn2.Attributes.GetNamedItem("enable").Value == "1")
                         {
                             XmlNode nwl = xn2.SelectSingleNode("property");
                             // A property whose name is neither WhiteList nor BlackList changes
                             // neither list. The ON flag below is still recomputed from the values
                             // the lists held before.
                             if (nwl.Attributes.GetNamedItem("name").Value == "WhiteList")
                             {
                                 UploadableFileExtension_WhiteList = nwl.Attributes.GetNamedItem("value").Value;
                                 debugLog("INFO", "BulkProcess getAccountInfo UploadableFileExtension_WhiteList:" + UploadableFileExtension_WhiteList);
                             }
                             else if (nwl.Attributes.GetNamedItem("name").Value == "BlackList")
                             {
                                 UploadableFileExtension_BlackList = nwl.Attributes.GetNamedItem("value").Value;
                                 debugLog("INFO", "BulkProcess getAccountInfo UploadableFileExtension_BlackList:" + UploadableFileExtension_BlackList);
                             }

                             // The flag is true when either list is non-empty, including a list
                             // left over from an earlier call. For example, a WhiteList from a
                             // previous reply keeps the flag on even if this reply only sent a
                             // BlackList.
                             UploadableFileExtension_ON = (!string.IsNullOrEmpty(UploadableFileExtension_WhiteList) || !string.IsNullOrEmpty(UploadableFileExtension_BlackList));
                             
                             break;
                         }

                     }


                } catch (System.Exception e) {
                    debugLog("ERROR", "BulkProcess getAccountInfo error 1, message = " + e.Message + ", stack trace = " + e.StackTrace);
                    tokenString = ""; //重新登入
                }
                
                oXML = null;
                
            }
            catch (System.Exception e)
            {
                debugLog("ERROR", "BulkProcess getAccountInfo error 2, message = " + e.Message + ", stack trace = " + e.StackTrace);
                tokenString = ""; //重新登入
            }
        }


        /// <summary>
        /// Writes the token under the user's BackupSetting key. An empty token is stored as an
        /// empty string, and any other token is passed through enc.StringEncrypt first. There is no
        /// try block, so registry errors reach the caller.
        /// </summary>
        private void setToken(string token)
        {
            RegistryKey currentUser = Reg_GetCurrentUser(this.GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + this.userID + @"\BackupSetting"));
            if (token == "")
                currentUser.SetValue("Token", "");
            else
                currentUser.SetValue("Token", enc.StringEncrypt(token));
            currentUser.Close();
            currentUser = null;
        }

        /// <summary>
        /// Writes one named value under the user's Stat key, storing null or empty status as "".
        /// Every exception is swallowed, so a failed write leaves no trace.
        /// </summary>
        private void setStatus(string type, string status)
        {
            try
            {
                RegistryKey currentUser = Reg_GetCurrentUser(this.GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\Stat"));


                if (string.IsNullOrEmpty(status))
                {
                    currentUser.SetValue(type, "");
                }
                else
                {
                    currentUser.SetValue(type, status);
                }

                currentUser.Close();
                currentUser = null;
            }
            catch
            {
            }

        }

        /// <summary>
        /// Reads one value under the user's Stat key. A missing value gives the default "", and any
        /// exception also gives "". Values that are not strings come back through ToString.
        /// </summary>
        private string getStatus(string type)
        {
            string status = "";
            try
            {
                RegistryKey currentUser = Reg_GetCurrentUser(this.GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\Stat"));
                status = currentUser.GetValue(type, "").ToString();
                currentUser.Close();
                currentUser = null;
            }
            catch
            {
            }
            return status;
        }
        
        /// <summary>
        /// Writes under File\&lt;key&gt; below the user's path, unlike addOnProcessingFileValue,
        /// which writes under Stat\&lt;key&gt;. A null value makes RegistryKey.SetValue throw
        /// ArgumentNullException, which is not caught here.
        /// </summary>
        private void updateOnProcessingFileValue(string key,string name, string value)   
        {
            RegistryKey currentUser = Reg_GetCurrentUser(this.GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\File\"+ key));
            if (value == "")
                currentUser.SetValue(name, "");
            else
                currentUser.SetValue(name , value);
            currentUser.Close();

            currentUser = null;
        }

        /// <summary>
        /// With a null or empty userID this returns "" without touching the registry. A missing
        /// value returns null. A non-string value throws InvalidCastException at the cast,
        /// uncaught.
        /// </summary>
        private string getAutomation(string type)
        {
            string value = "";
            if (!string.IsNullOrEmpty(userID))
            {
                RegistryKey currentUser = Reg_GetCurrentUser(this.GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupSetting"));
                value = (string)currentUser.GetValue(type);
                currentUser.Close();
                currentUser = null;
            }
            return value;
        }


        /// <summary>
        /// Stores BackupFirstRun under the same Stat key that getStatus reads, so
        /// getStatus("BackupFirstRun") returns what was written here.
        /// </summary>
        private void setBackupFirstRun(string status)
        {
            RegistryKey currentUser = Reg_GetCurrentUser(this.GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\Stat"));

            if (status == "")
            {
                currentUser.SetValue("BackupFirstRun", "");
            }
            else
            {
                currentUser.SetValue("BackupFirstRun", status);
            }
            currentUser.Close();
            currentUser = null;
        }


        /// <summary>
        /// Writes the value under Stat exactly as given, with no try block. A null value throws out
        /// of SetValue.
        /// </summary>
        private void setBandWidth(string key, string value)
        {
            RegistryKey currentUser = Reg_GetCurrentUser(this.GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\Stat"));
            currentUser.SetValue(key, value);
            currentUser.Close();
            currentUser = null;
        }

        /// <summary>
        /// Overwrites a counter kept per root folder. The root is the first match, in this order,
        /// of the main sync folder, then the special folders, then the backup folders, comparing
        /// paths case-insensitively by prefix. The matched root becomes a subkey name with
        /// backslashes turned into underscores. When nothing matches, the subkey name part is
        /// empty. Errors are logged and the write is dropped.
        /// </summary>
        private void updateRuleStatValue(string path, string key, long value)
        {
            try
            {
                RegistryKey currentUser;
                string masterpath = "";
                if (path.ToLower().StartsWith(this.mainSyncFolderPath.ToLower()))
                {
                    masterpath = this.mainSyncFolderPath;
                }

                if (masterpath == "")
                {
                    for (int i = 0; i < specialFolderListCount; i++)
                    {

                        string specialSubPath = specialFolderLocalPathList[i];

                        // A backslash is added only when the folder exists. This keeps C:\Docs
                        // from claiming C:\Docs2\a.txt. A folder that no longer exists is compared
                        // without it.
                        if (System.IO.Directory.Exists(specialSubPath))
                            specialSubPath = specialSubPath + "\\";

                        if (path.ToLower().StartsWith(specialSubPath.ToLower()))
                        {
                            // The list entry is stored, not the copy with the added backslash, so
                            // the subkey name never ends in an underscore.
                            masterpath = specialFolderLocalPathList[i];
                            break;
                        }
                    }
                }

                if (masterpath == "")
                {

                    for (int i = 0; i < backupFolderListCount; i++)
                    {

                        string backupFolderPath = backupFolderLocalPathList[i];

                        if (System.IO.Directory.Exists(backupFolderPath))
                            backupFolderPath = backupFolderPath + "\\";

                        if (path.ToLower().StartsWith(backupFolderPath.ToLower()))
                        {
                            masterpath = backupFolderLocalPathList[i];
                            break;
                        }
                    }
                }


                // For example, the root D:\Backup becomes the subkey Stat\D:_Backup.
                currentUser = Reg_GetCurrentUser( GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\Stat\" + masterpath.Replace(@"\", @"_")));
                // The number is stored as a decimal string because addRuleStatValue reads it back
                // as a string.
                currentUser.SetValue(key, Convert.ToString(value));
                currentUser.Close();
                currentUser = null;
            }
            catch (Exception e)
            {
                debugLog("Error", "updateRuleStatValue: Unexpected error. " + e.Message);
            }
        }

        /// <summary>
        /// Adds to the same per-root counter that updateRuleStatValue overwrites, resolving the
        /// root the same way. An empty path skips the search and uses an empty subkey name. For
        /// example, a stored "100" plus value 25 is written back as "125".
        /// </summary>
        private void addRuleStatValue(string path, string key, long value)
        {
            try
            {
                RegistryKey currentUser;
                long tempvalue;
                long newvalue;
                string masterpath = "";
                if (path != "")
                {
                    if (path.ToLower().StartsWith(this.mainSyncFolderPath.ToLower()))
                    {
                        masterpath = this.mainSyncFolderPath;
                    }

                    if (masterpath == "")
                    {
                        for (int i = 0; i < specialFolderListCount; i++)
                        {
                            string specialSubPath = specialFolderLocalPathList[i];

                            if (System.IO.Directory.Exists(specialSubPath))
                                specialSubPath = specialSubPath + "\\";

                            if (path.ToLower().StartsWith(specialSubPath.ToLower()))
                            {
                                masterpath = specialFolderLocalPathList[i];
                                break;
                            }
                        }
                    }

                    if (masterpath == "")
                    {

                        for (int i = 0; i < backupFolderListCount; i++)
                        {

                            string backupFolderPath = backupFolderLocalPathList[i];

                            if (System.IO.Directory.Exists(backupFolderPath))
                                backupFolderPath = backupFolderPath + "\\";

                            if (path.ToLower().StartsWith(backupFolderPath.ToLower()))
                            {
                                masterpath = backupFolderLocalPathList[i];
                                break;
                            }
                        }
                    }

                }
                else
                {
                    masterpath = "";
                }
                currentUser = Reg_GetCurrentUser(this.GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\Stat\" + masterpath.Replace(@"\", @"_")));
                // A missing value casts to null, and Convert.ToInt64 of a null string gives 0, so
                // the first add starts from zero. A stored value that is not a string fails the
                // cast, and that is only logged.
                tempvalue = Convert.ToInt64((string)currentUser.GetValue(key));
                newvalue = tempvalue + value;
                currentUser.SetValue(key, Convert.ToString(newvalue));
                currentUser.Close();
                currentUser = null;
            }
            catch (Exception e)
            {
                debugLog("Error", "addRuleStatValue: Unexpected error. " + e.Message);
            }
        }

        /// <summary>
        /// Read-add-write of one counter under Stat\&lt;key&gt;, working the same way as
        /// addRuleStatValue but on a key named directly by the caller.
        /// </summary>
        private void addOnProcessingFileValue(string key,string name, long value)
        {
            try
            {
                RegistryKey currentUser;
                long tempvalue;
                long newvalue;
            
                currentUser = Reg_GetCurrentUser(this.GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\Stat\"+key));
                tempvalue = Convert.ToInt64((string)currentUser.GetValue(name));
                newvalue = tempvalue + value;
                currentUser.SetValue(name, Convert.ToString(newvalue));
                currentUser.Close();
                currentUser = null;
            }
            catch (Exception e)
            {
                debugLog("Error", "addOnProcessingFileValue: Unexpected error. " + e.Message);
            }
        }

        /// <summary>
        /// Application.Exit asks the message loops to close and then returns, so the caller keeps
        /// running. deleteFolderFile therefore checks the folder again right after calling this.
        /// </summary>
        public void checkMainSyncFolderExist()
        {
            if (!Directory.Exists(mainSyncFolderPath))
            {
                debugLog("INFO", "checkMainSyncFolderExist exit :mainSyncFolderPath not exist!!");
                debugLog("Error", "checkMainSyncFolderExist End App");
                System.Windows.Forms.Application.Exit();
            }
        }

        /// <summary>
        /// Returns false without posting when the main sync folder is gone, the token is empty, or
        /// the target is the main sync folder itself. Any type other than "FOLDER" is sent to the
        /// file endpoint. Success is true only when the reply contains
        /// "&lt;status&gt;0&lt;/status&gt;".
        /// </summary>
        public bool deleteFolderFile(string type, string currentID,bool isBackup,string inUserId)
        {
            checkMainSyncFolderExist();
            bool ret = false;
            if (!Directory.Exists(mainSyncFolderPath))
                return ret;

            if (tokenString == "")
                return ret;

            // Replacing an empty scrip changes the shared field, so later requests send
            // "system.new" as well.
            if (etagString == "")
                etagString = "system.new";

            // Both IDs are trimmed, so padding whitespace cannot get the root folder removed.
            if (type == "FOLDER" && currentID.Trim() == mainSyncFolderID.Trim())
                return false;


            string mXML;
            string rxml;
            string status;

            string computerSeq_XML;

            // The computer sequence is only sent for backup removals.
            if (isBackup)
                computerSeq_XML = "<computerseq>" + ComputerSeq + "</computerseq>";
            else
                computerSeq_XML = "";

            // For the current or an unspecified user, the request carries userID. For another
            // user, it carries inUserId, adds isgroupaware 1, and passes an extra true to
            // postData.
            if (string.IsNullOrEmpty(inUserId) || inUserId == userID)
            {
                mXML = "<remove><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid>" + computerSeq_XML + "<id>" + currentID + "</id><isencrypted>0</isencrypted><issharing>0</issharing></remove>";

                if (type == "FOLDER")
                    rxml = this.postData(SURL1.infoRelayURL + "/folder/remove/", mXML, isBackup);
                else
                    rxml = this.postData(SURL1.infoRelayURL + "/file/remove/", mXML, isBackup);
                
            }
            else
            {
                mXML = "<remove><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + inUserId + "</userid>" + computerSeq_XML + "<id>" + currentID + "</id><isencrypted>0</isencrypted><issharing>0</issharing><isgroupaware>1</isgroupaware></remove>";
                
                if (type == "FOLDER")
                    rxml = this.postData(SURL1.infoRelayURL + "/folder/remove/", mXML, isBackup, true);
                else
                    rxml = this.postData(SURL1.infoRelayURL + "/file/remove/", mXML, isBackup, true);
            }

            // String.Replace throws when the text to find is empty, hence the check before masking
            // the token as "***".
            if (ShowAllLog)
                debugLog("INFO", "deleteFolderFile: mXML:" + (string.IsNullOrEmpty(tokenString) ? mXML : mXML.Replace(tokenString, "***")));

            if (ShowAllLog)
                debugLog("INFO", "deleteFolderFile: responseXML:" + rxml);


            // A plain substring test, so any "<status>0</status>" in the reply counts as success.
            // Only successes are recorded through addHistory.
            if (rxml.IndexOf("<status>0</status>") != -1)
            {
                this.addHistory("delete " + type + ":" + currentID, "OK",isBackup);
                ret = true;
                return ret;
            }
            else
            {
                try
                {
                    // The cut starts at "<status>" and stops before "</status>", so it keeps the
                    // opening tag. For example, "<status>5</status>" logs "<status>5". Without the
                    // tags, Substring gets -1 and throws, and nothing is logged.
                    status = rxml.Substring(rxml.IndexOf("<status>"), rxml.IndexOf("</status>") - rxml.IndexOf("<status>"));
                    debugLog("Error", "deleteFolderFile status:" + status);
                }
                catch
                {
                }
                return ret;
            }

        }

        /// <summary>
        /// Sends the same request shape as deleteFolderFile with a parent element added. It does
        /// not check the main sync folder and adds no history entry. It always passes false where
        /// deleteFolderFile passes isBackup.
        /// </summary>
        public bool MoveFolderFile(string type, string currentID, string newParentID, string inUserId)
        {
            
            if (tokenString == "")
                return false;
            if (etagString == "")
                etagString = "system.new";

            string mXML;
            string rxml;

            // This stays empty, so move requests never carry a computer sequence.
            string computerSeq_XML = "";
            if (string.IsNullOrEmpty(inUserId) || inUserId == userID)
            {
                mXML = "<move><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid>" + computerSeq_XML + "<id>" + currentID + "</id><parent>" + newParentID + "</parent><issharing>0</issharing></move>";

                if (type == "FOLDER")
                    rxml = this.postData(SURL1.infoRelayURL + "/folder/move/", mXML, false);
                else
                    rxml = this.postData(SURL1.infoRelayURL + "/file/move/", mXML, false);
            }
            else
            {
                mXML = "<move><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + inUserId + "</userid>" + computerSeq_XML + "<id>" + currentID + "</id><parent>" + newParentID + "</parent><issharing>0</issharing><isgroupaware>1</isgroupaware></move>";
                if (type == "FOLDER")
                    rxml = this.postData(SURL1.infoRelayURL + "/folder/move/", mXML, false, true);
                else
                    rxml = this.postData(SURL1.infoRelayURL + "/file/move/", mXML, false, true);
            }


            if (rxml.IndexOf("<status>0</status>") != -1)
            {
                debugLog("INFO", "MoveFolderFile OK!");
                return true;
            }
            else
            {
                debugLog("INFO", "MoveFolderFile Fail!");

                return false;
            }

        }

        /// <summary>
        /// Streams remoteFilename into localFilename and returns offset plus the bytes read. The
        /// negative returns are -777 for a "/?fe=" error address, -111 when backup is disabled or
        /// sync is turned off mid-transfer, -888 for a WebException and -999 for anything else. The
        /// offset only selects append mode and the starting count, since the request is built the
        /// same for every offset.
        /// </summary>
        public long downloadFileFromWeb(string remoteFilename,string localFilename,string originalFilename,long offset)
        {
            DateTime startTime;
            DateTime EndTime;
            long offset1 = offset;
            Stream srIStream = null;
            FileStream fw = null;
            WebResponse wr = null;
            HttpWebRequest hwrq;
            WebProxy myProxy;
            string h1;
            RegistryKey myReg;
            int speed;

            string useproxy = "";
            string proxyID = "";
            string proxyPWD = "";
            string proxyURL = "";
            string proxyPort = "";
            string proxyDomain = "";


            try
            {
                hwrq = (HttpWebRequest)HttpWebRequest.Create(remoteFilename);


                h1 = "Cookie=OMNISTORE_VER=1_0;";
                
                h1 = inlastCommand.AddLastCommandToHeader(h1);

                // rand uses DateTime ticks, so the cookie text differs on each call.
                h1 = h1 + ";c=0;v=" + this.versionString + ";EEE_MANU=" + this.stringManufacturer + ";EEE_PROD=" + this.stringProductName + ";OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor) + ";sid=" + this.sequenceID + ";rand=" + System.DateTime.Now.Ticks;
                hwrq.Headers.Add("Cookie", h1);
                // This only governs GetResponse. Reads from the response stream still follow
                // ReadWriteTimeout, which is left at its default here.
                hwrq.Timeout = -1; //No timeout.

                speed = 0;

                // myReg is reused for the settings reads and is closed only on the success path
                // below.
                myReg = Reg_GetCurrentUser(this.GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"));
                
                // The speed is read first, so a non-numeric UploadSpeedInKbps throws and resets
                // every proxy setting to no proxy, even ones that were valid. A missing value
                // converts to 0.
                try
                {
                    speed = Convert.ToInt32((string)myReg.GetValue("UploadSpeedInKbps"));

                    //Proxy
                    useproxy = (string)myReg.GetValue("UseProxy");
                    proxyID = (string)myReg.GetValue("ProxyUID");
                    proxyPWD = (string)myReg.GetValue("ProxyPassword");
                    proxyURL = (string)myReg.GetValue("ProxyUrl");
                    proxyPort = (string)myReg.GetValue("ProxyPort");
                }
                catch(Exception e)
                {
                    speed = 0;

                    useproxy = "N";
                    proxyID = "";
                    proxyPWD = "";
                    proxyURL = "";
                    proxyPort = "";
                }
                // A value other than "1" leaves ShowAllLog as it was. It is only forced to false
                // when the read throws.
                try
                {
                    //Show All log
                    if ((string)myReg.GetValue("DebugShowAll") == "1")
                        ShowAllLog = true;
                   
                }
                catch (Exception e)
                {
                    ShowAllLog = false;
                }




                //Proxy Setting
                if (useproxy == "Y")
                {
                    // Expect100Continue is a process-wide static, so changing it affects every
                    // later request in the process, not just this one.
                    ServicePointManager.Expect100Continue = false;
                    string proxyHost = "http://" + proxyURL + ":" + proxyPort + "/";
                    myProxy = new WebProxy(proxyHost);
                    // If ProxyUID is missing, proxyID is null and Length throws. The general catch
                    // then returns -999.
                    if (proxyID.Length > 0)
                    {
                        NetworkCredential networkCredential = new NetworkCredential(proxyID, proxyPWD);
                        if (proxyDomain.Length > 0)
                        {
                            networkCredential.Domain = proxyDomain;
                        }
                        myProxy.Credentials = networkCredential;

                    }
                    hwrq.Proxy = myProxy;
                }
                else if (useproxy == "A")
                {
                    int ieProxyEnable;
                    string ieProxyServer;

                    ieProxyEnable = 0;
                    ieProxyServer = "";

                    //Use IE Setting
                    RegistryKey ieReg = Reg_GetCurrentUser(@"Software\Microsoft\Windows\CurrentVersion\Internet Settings\");
                    try
                    {
                        // A missing ProxyEnable is null, and unboxing it throws, which the catch
                        // turns into "disabled". ProxyServer can be a single host:port or a
                        // per-protocol list. For example, "http=p1:80;https=p1:443" yields
                        // "p1:80".
                        ieProxyEnable = (int)ieReg.GetValue("ProxyEnable");
                        ieProxyServer = (string)ieReg.GetValue("ProxyServer");

                        string[] ieProxyArray = ieProxyServer.Split(';');
                        for (int i = 0; i < ieProxyArray.Length; i++)
                        {
                            if (ieProxyArray[i].IndexOf("http=") >= 0)
                            {
                                ieProxyServer = ieProxyArray[i].Substring(ieProxyArray[i].IndexOf("http=") + 5);
                            }
                        }
                    }
                    catch
                    {
                        ieProxyEnable = 0;
                        ieProxyServer = "";
                    }
                    ieReg.Close();

                    // Takes the host from the Internet Settings entry and sends the logged-in
                    // user's default network credentials to it.
                    if (ieProxyEnable == 1)
                    {
                        ServicePointManager.Expect100Continue = false;
                        myProxy = new WebProxy(ieProxyServer);
                        myProxy.Credentials = CredentialCache.DefaultNetworkCredentials;
                        hwrq.Proxy = myProxy;

                    }
                    else
                    {
                        // A null Proxy makes the request connect directly, bypassing any system
                        // default proxy.
                        hwrq.Proxy = null;
                    }
                }
                else
                {
                    hwrq.Proxy = null;
                }

                hwrq.UserAgent = "Mozilla 5.0";

                startTime = System.DateTime.Now;


                if (hwrq != null)
                {
                    //Start&End Time
                    DateTime ConnectTime = System.DateTime.Now;
                    if(ShowAllLog)
                        ConnectTime = DateTime.Now;
                    
                    // Redirects are followed by default, so hwrq.Address is the URI that finally
                    // answered. The "/?fe=" test below relies on that.
                    wr = hwrq.GetResponse();

                    if (hwrq.Address.AbsoluteUri.IndexOf("/?fe=") >= 0)
                    {
                        string errorMEssage = ""; 
                        try
                        { 

                           // Takes everything after the first "=" in the final URI. For example,
                           // ".../?fe=12" yields "12". An empty result falls through and downloads
                           // the response body.
                           errorMEssage = hwrq.Address.AbsoluteUri.Substring(hwrq.Address.AbsoluteUri.IndexOf("=") + 1);

                        } catch(Exception e){
                            
                        }

                       if(!string.IsNullOrEmpty(errorMEssage)){
                           debugLog("ERROR", "Download File Error "  + errorMEssage + ":" + originalFilename);
                           wr.Close();
                           return -777; //-777=Download File Error                          
                       }

                    }

                    // ContentLength is -1 when the server sends no length. Progress then stays 0
                    // because of the guard below.
                    long cLength = wr.ContentLength;
                    
                    if (wr != null)
                    {
                        srIStream = wr.GetResponseStream();

                        // File.Create truncates any existing file. FileMode.Append creates the
                        // file if needed and positions writes at its end.
                        if (offset1 == 0)
                            fw = File.Create(localFilename);
                        else
                        {
                            fw = new FileStream(localFilename, FileMode.Append);
                        }


                        // Each 1 KB chunk also costs a registry write, a tooltip update and
                        // possibly a File value update.
                        byte[] buff = new byte[1024];
                        int bytesRead;

                        do
                        {
                            // Checked before every read. On stop, the bytes already written stay
                            // in the local file. The last-command data and the LCTWS value are not
                            // touched on this path.
                            if (this.getBackupEnable() == "0" || this.getDisableSync()=="1")
                            {
                                if (wr != null)
                                {
                                    wr.Close();
                                    wr = null;
                                }
                                if (srIStream != null)
                                {
                                    srIStream.Close();
                                    srIStream.Dispose();
                                    srIStream = null;
                                }
                                if (fw != null)
                                {
                                    fw.Close();
                                    fw.Dispose();
                                    fw = null;
                                }

                                return -111;
                            }
                            
                            // Read returns 0 at end of stream. The body still runs once more,
                            // writing zero bytes and repeating the status updates.
                            bytesRead = srIStream.Read(buff, 0, buff.Length);

                            //Write to file
                            fw.Write(buff, 0, bytesRead);

                            //Show processed Size
                            offset1 = offset1 + bytesRead;

                            //Update Label
                            // A key of its own: under Mono, the Close of another key of this path (setToolTip's) ends a held one.
                            RegistryKey myReg1 = Reg_GetCurrentUser(this.GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"));
                            // The date and time parts are concatenated as plain numbers with no
                            // zero padding.
                            myReg1.SetValue("SystemTrayStatus", DateTime.Now.Year + "/" + DateTime.Now.Month + "/" + DateTime.Now.Day + " " + DateTime.Now.Hour + ":" + DateTime.Now.Minute + ":" + DateTime.Now.Second);
                            myReg1.Close();

                            //Update ToolTip
                            int progress = 0;
                            // progress = offset1 * 100 / cLength in integer math. For example,
                            // 512000 of 1024000 bytes gives 50.
                            if(cLength>0)
                                 progress = Convert.ToInt32(offset1 * 100 / cLength);

                            string fileName1 = System.IO.Path.GetFileName(originalFilename);
                            // Names longer than 30 characters are cut to 30 and "..." is appended.
                            if (fileName1.Length > 30)
                            {
                                fileName1 = fileName1.Substring(0, 30) + "...";
                            }

                            this.setToolTip(fileName1 + " " + Convert.ToString(progress) + "%");

                            // Only downloads under the main sync folder report ProcessedSize.
                            // ClearMySyncFolderNowDownLoadFIleInfo blanks that value later.
                            if (originalFilename.ToLower().StartsWith(this.mainSyncFolderPath.ToLower()))
                            {
                                updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", offset1.ToString());
                            }

                        } while (bytesRead > 0);

                        if (ShowAllLog)
                        {
                            long TransMB = 0;
                            TimeSpan ts = new TimeSpan(DateTime.Now.Ticks - ConnectTime.Ticks);
                            if (offset > 0)
                            {
                                
                                try
                                {
                                    // Both divisions are integer divisions and round down. For
                                    // example, 3,500,000 bytes report 3 MB.
                                    TransMB = (offset1 - offset) / 1024 / 1024;
                                }
                                catch
                                {
                                    TransMB = 0;
                                }

                                debugLog("INFO", "!! Download File start form byte" + offset + " Sec:" + ts.TotalSeconds + ", MB:" + TransMB + " , originalFilename:" + originalFilename);
                            }
                            else
                            {

                                try
                                {
                                    TransMB = offset1 / 1024 / 1024;
                                }
                                catch
                                {
                                    TransMB = 0;
                                }
                                debugLog("INFO", "!! Download File Sec:" + ts.TotalSeconds + ", MB:" + TransMB + " , originalFilename:" + originalFilename);

                            }
                        }

                    }

                    this.setToolTip("");

                    EndTime = System.DateTime.Now;

                    //For Generation last command information.
                    long totalExecuteSecs = Convert.ToInt64((EndTime - unix_start_time).TotalSeconds);
                    long ms = (long)(EndTime - startTime).TotalMilliseconds;

                    string commandName1 = "directdownload";
                    long cb1 = offset1;

                    inlastCommand.setLastCommandData(commandName1, totalExecuteSecs, ms, cb1);

                }

                if (wr != null)
                {
                    wr.Close();
                    wr = null;
                }

                if (srIStream != null)
                {
                    srIStream.Close();
                    srIStream.Dispose();
                    srIStream = null;
                }

                if (fw != null)
                {
                    fw.Close();
                    fw.Dispose();
                    fw = null;
                }

                try
                {
                    // LCTWS is set to "" here after a completed download, and the WebException
                    // handler sets it to "1".
                    RegistryKey myReg1 = Reg_GetCurrentUser(this.GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                    myReg1.SetValue("LCTWS", "");
                }
                catch
                {

                }
                    

                    myReg.Close();
                    myReg = null;

                    return offset1;
                
            }
            catch (WebException e)
            {
                // Set on every WebException. This method never resets it.
                SURL1.inwebRelayURL_lastConnFail = true;

                try
                {
                    RegistryKey myReg1 = Reg_GetCurrentUser(this.GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                    myReg1.SetValue("LCTWS", "1");

                }
                catch
                {

                }

                debugLog("ERROR", "downloadFileFromWeb web error, message = " + e.Message + ", stack trace = " + e.StackTrace);

                if (wr != null)
                {
                    wr.Close();
                    wr = null;
                }
                if (srIStream != null)
                {
                    srIStream.Close();
                    srIStream.Dispose();
                    srIStream = null;
                }
                if (fw != null)
                {
                    fw.Close();
                    fw.Dispose();
                    fw = null;
                }

                try
                {
                    // Only an HTTP 403 that carries a response triggers CallApiStatus2OP. Any
                    // error from that is swallowed, and -888 is returned either way.
                    if (e.Status == WebExceptionStatus.ProtocolError && e.Response != null)
                    {

                        HttpWebResponse httpResponse = (HttpWebResponse)e.Response;
                        if (httpResponse.StatusCode == HttpStatusCode.Forbidden)
                        {
                            CallApiStatus2OP();

                        }


                    }
                }
                catch
                {

                }
               
                return -888;


            }
            catch (Exception e)
            {
                debugLog("ERROR", "downloadFileFromWeb error, message = " + e.Message + ", stack trace = " + e.StackTrace);
                if (wr != null)
                {
                    wr.Close();
                    wr = null;
                }
                if (srIStream != null)
                {
                    srIStream.Close();
                    srIStream.Dispose();
                    srIStream = null;
                }
                if (fw != null)
                {
                    fw.Close();
                    fw.Dispose();
                    fw = null;
                }
                return -999;
            }
        }


        /// <summary>
        /// Looks up the transaction ID stored by setDownloadTransID for this path and hash.
        /// OpenSubKey returns null for a missing key and opens read-only, so a lookup never creates
        /// a key. A missing key, a missing value or any exception all give "".
        /// </summary>
        private string getDownloadTransID(string filePath, string hashValue)
        {
            try
            {
                string TransID = "";

                // On Windows both replacements hit "\", and elsewhere the second also replaces
                // "/". For example, "C:\a\b.txt" becomes "C:_a_b.txt".
                filePath = filePath.Replace(@"\", "_").Replace(Path.DirectorySeparatorChar, '_');
                
                // The cut happens before the hash is appended, so two long paths with the same
                // first 200 characters differ only by hash. Registry key names are limited to 255
                // characters.
                if (filePath.Length > 200)
                    filePath = filePath.Substring(0, 200);

                RegistryKey DownloadTransaction = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\") + this.userID + @"\DownloadTransaction\" + filePath + hashValue);
                if (DownloadTransaction == null)
                    return "";

                TransID = (string)DownloadTransaction.GetValue("TransID");
                if (TransID == null)
                    return "";
                DownloadTransaction.Close();
                DownloadTransaction = null;
                return TransID;
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// A null value makes SetValue throw, and that exception is swallowed like every other
        /// here.
        /// </summary>
        private void setLastDownloadFile(string value)
        {
            try
            {
                RegistryKey myReg = Reg_GetCurrentUser(this.GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\"+this.userID+@"\BackupSetting\"));
                myReg.SetValue("LastDownloadFile", value);
                myReg.Close();
                myReg = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Builds the key name exactly as getDownloadTransID does, so both methods reach the same
        /// key. An empty transactionID removes the file's whole subtree. DeleteSubKeyTree throws
        /// when the subkey is missing, and the catch absorbs that.
        /// </summary>
        private void setDownloadTransID(string filePath, string hashValue, string transactionID)
        {

            try
            {
                filePath = filePath.Replace(@"\", "_").Replace(Path.DirectorySeparatorChar, '_');
                RegistryKey DownloadTransaction;
                if (filePath.Length > 200)
                    filePath = filePath.Substring(0, 200);

                if (transactionID == "")
                {
                    DownloadTransaction = Reg_GetCurrentUser(this.GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\DownloadTransaction"));
                    DownloadTransaction.DeleteSubKeyTree(filePath + hashValue);
                    return;
                }

                DownloadTransaction = Reg_GetCurrentUser(this.GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\DownloadTransaction\" + filePath + hashValue));
                DownloadTransaction.SetValue("TransID", transactionID);
                // Time is written only when absent, so it keeps the moment the first ID was
                // stored. SetValue stores a DateTime as its string form, which is why the cast to
                // string works here.
                if ((string)DownloadTransaction.GetValue("Time") == null)
                    DownloadTransaction.SetValue("Time", System.DateTime.Now);

                DownloadTransaction.Close();
                DownloadTransaction = null;

            }
            catch
            {
            }
        }

        /// <summary>
        /// FilePath under OnProcessingDownloadFile is blanked on every call. The four values under
        /// OnProcessingMySyncFolderFile are blanked only for paths under the main sync folder, the
        /// same prefix test downloadFileFromWeb uses before writing ProcessedSize.
        /// </summary>
        private void ClearMySyncFolderNowDownLoadFIleInfo(string downloadPath)
        {
            updateOnProcessingFileValue("OnProcessingDownloadFile", "FilePath", "");

            if (downloadPath.ToLower().StartsWith(this.mainSyncFolderPath.ToLower()))
            {
                updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Direction", "");
                updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FilePath", "");
                updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", "");
                updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FileSize", "");
            }
        }
        #endregion
    }
}
