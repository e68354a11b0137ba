/*
 * Looks up folder and file ids on a cloud relay, and keeps per-user upload, backup and sync state
 * in the registry for a partial bulk-processing class. Each lookup builds an XML request string
 * from the session token, the stored scrip value and a user id, posts it through postData, and
 * sorts the reply by searching its text for status tags. Status 2 clears the token, status 20
 * starts the reset-password path, status 999 returns "NETWORK_ERROR", and any reply without status
 * 0 returns an empty string. getFolderAttr also copies the reply's scrip into etagString, so later
 * requests send it. The registry helpers record the locked upload file, match backup roots and
 * decide whether a backup or sync run should stop now.
 */
#region Using Directives

using System;
using System.Globalization;
using System.IO;
using System.Management;
using System.Net.NetworkInformation;
using System.Windows.Forms;
using System.Xml;
using System.Xml.XPath;
using Obsaza.Utility;
using log4net;
using System.Security.Cryptography;


#endregion

namespace RalvoRio.Lorravel
{
    /// <summary>
    /// common used function
    /// </summary>
    internal partial class BulkProcess
    {
        #region folder / file name handling rules

        /// <summary>
        /// Check whether the path contains an invalid character
        /// </summary>
        private bool ifContainInvalidChar(string path)
        {
            // Each of these nine characters, which Windows forbids in file names, returns true on
            // its own. A null path throws on the first Contains.
            if (path.Contains("\\")) return true;
            if (path.Contains("/")) return true;
            if (path.Contains(":")) return true;
            if (path.Contains("*")) return true;
            if (path.Contains("?")) return true;
            if (path.Contains("\"")) return true;
            if (path.Contains("<")) return true;
            if (path.Contains(">")) return true;
            if (path.Contains("|")) return true;
            return false;
        }

        #endregion

        #region Cloud APIs

        /// <summary>
        /// Get folder attribute.
        /// </summary>
        /// <param name="inUserId">Owner of siared folder.</param>
        public string getFolderAttr(string currentFolderName, string parentFolderID, string inUserId)
        {
            string current_url;
            string result;

            // Stays empty unless the reply parses; callers get "" for "not found" and for most
            // errors.
            string currentFolderID = "";
            System.Xml.XmlDocument currentFolderIDXml = new System.Xml.XmlDocument();
            // With no resolver, LoadXml does not fetch external DTDs or entities named in the
            // reply.
            currentFolderIDXml.XmlResolver = null;

            //to get currentFolderID                                                                                                  
            if (string.IsNullOrEmpty(inUserId) || inUserId == userID)
            {
                current_url = "<propfind><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>"
                                + userID + "</userid><parent>" + parentFolderID + "</parent><find>"
                                + Obsaza.Utility.SimpleBase64.Encode(currentFolderName) + "</find><type>system.folder</type></propfind>";
            }
            else
            {
                current_url = "<propfind><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>"
                                + inUserId + "</userid><parent>" + parentFolderID + "</parent><find>"
                                + Obsaza.Utility.SimpleBase64.Encode(currentFolderName) + "</find><type>system.folder</type><isshared>1</isshared></propfind>";
            }
            result = postData(SURL1.infoRelayURL + "/find/propfind/", current_url, true);

            // The tags are matched as whole strings, so "<status>2</status>" does not match a
            // status 20 reply. Status 2, 20 and 999 are tested first. The final test turns any
            // reply that lacks status 0 into an empty result.
            if (result.IndexOf("<status>2</status>") != -1)
            {
                CallApiStatus2OP();
                debugLog("Error", "getCurrentFolderID: Invalid username / password.");
                // Clears the token through setToken after reporting the bad-credentials status.
                setToken("");
                currentFolderIDXml = null;
                return "";
            }
            else if (result.IndexOf("<status>20</status>") != -1)
            {
                debugLog("Error", "getCurrentFolderID: status 20");
                CallApiStatusNeedResetPwd();
                return "";
            }
            else if (result.IndexOf("<status>999</status>") != -1)
            {
                debugLog("Error", "getCurrentFolderID: Network error.");
                currentFolderIDXml = null;
                // This sentinel lets callers tell a network failure apart from a folder that is
                // missing, which returns "".
                return "NETWORK_ERROR";//Network error
            }
            else if (result.IndexOf("<status>0</status>") == -1)
            {
                debugLog("Error", "getCurrentFolderID: Unexcepted result.");

                currentFolderIDXml = null;
                return "";
            }
            else
            {
                try
                {
                    currentFolderIDXml.LoadXml(result);
                    XmlNodeList currentFolderIDXmlNode = currentFolderIDXml.SelectNodes("propfind");
                    // Saves the newest scrip from the reply, so the next request carries it. Of
                    // the lookups in this file, only this one updates etagString.
                    etagString = currentFolderIDXmlNode.Item(0).SelectNodes("scrip").Item(0).InnerText;
                    string result_type = currentFolderIDXmlNode.Item(0).SelectNodes("type").Item(0).InnerText;

                    System.TimeSpan diff_time = DateTime.UtcNow - unix_start_time;

                    string item_date = System.Convert.ToString(System.Convert.ToUInt32(diff_time.TotalSeconds));

                    // Takes the id from attribute/finfo when the reply has it. If that node is
                    // missing, Item(0) is null and the chained call throws, so the catch falls
                    // back to the top-level id element.
                    try
                    {
                        currentFolderID = currentFolderIDXmlNode.Item(0).SelectNodes("attribute").Item(0).SelectNodes("finfo").Item(0).InnerText;
                    }
                    catch
                    {
                        currentFolderID = currentFolderIDXmlNode.Item(0).SelectNodes("id").Item(0).InnerText;
                    }
                }
                catch
                {
                    // Any missing propfind, scrip, type or id node, or malformed XML, ends up here
                    // and returns "".
                    debugLog("Error", "getFolderAttr: Invalid XML.");
                    currentFolderIDXml = null;
                    return "";
                }
                return currentFolderID;
            }
        }

        /// <summary>
        /// Get target file's attribute.
        /// </summary>
        /// <param name="inUserId">Owner of siared folder.</param>
        public string getFileAttr(string currentFolderID, string currentFileName, string inUserId)
        {
            // Without a token no request is sent, and the result looks the same as "not found".
            if (tokenString == "") return "";

            // An empty scrip is replaced before the request is built, so the scrip element is
            // never sent empty.
            if (etagString == "") etagString = "system.new";
            string current_url;
            string result;

            string currentFileID;
            System.Xml.XmlDocument currentFileIDXml = new System.Xml.XmlDocument();
            currentFileIDXml.XmlResolver = null;

            //to get currentFileID
            if (string.IsNullOrEmpty(inUserId) || inUserId == userID)
            {
                current_url = "<propfind><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>"
                                + userID + "</userid><parent>" + currentFolderID + "</parent><find>"
                                + Obsaza.Utility.SimpleBase64.Encode(currentFileName) + "</find><type>system.file</type></propfind>";
                result = postData(SURL1.infoRelayURL + "/find/propfind/", current_url, true);
            }
            else
            {
                current_url = "<propfind><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>"
                                + inUserId + "</userid><parent>" + currentFolderID + "</parent><find>"
                                + Obsaza.Utility.SimpleBase64.Encode(currentFileName) + "</find><type>system.file</type><isshared>1</isshared></propfind>";
                // Shared lookups pass a fourth true argument to postData. getCurrentFileID uses
                // the three-argument call for both owners.
                result = postData(SURL1.infoRelayURL + "/find/propfind/", current_url, true, true);
            }



            if (result.IndexOf("<status>2</status>") != -1)
            {
                CallApiStatus2OP();
                // Clears tokenString directly, so this method and getCurrentFileID return "" at
                // once until a new token is set.
                tokenString = "";
                currentFileIDXml = null;
                return "";
            }
            else if (result.IndexOf("<status>20</status>") != -1)
            {
                debugLog("Error", "propfind: status 20");
                CallApiStatusNeedResetPwd();
                return "";
            }
            else if (result.IndexOf("<status>999</status>") != -1)
            {
                debugLog("Error", "getFileAttr(): Network Error.");
                currentFileIDXml = null;
                return "NETWORK_ERROR";//Network error
            }
            else if (result.IndexOf("<status>0</status>") == -1)
            {
                currentFileIDXml = null;
                return "";
            }
            else
            {
                try
                {
                    if (string.IsNullOrEmpty(result))
                    {
                        debugLog("ERROR", "getCurrentFileID propfind return null");
                        return "";
                    }
                    currentFileIDXml.LoadXml(result);
                    XmlNodeList currentFileIDXmlNode = currentFileIDXml.SelectNodes("propfind");
                    string result_type = currentFileIDXmlNode.Item(0).SelectNodes("type").Item(0).InnerText;

                    // A "system.notfound" type gives "", the same value as a parse error. Only
                    // status 999 gives "NETWORK_ERROR".
                    if (result_type != "system.notfound")
                    {
                        currentFileID = currentFileIDXmlNode.Item(0).SelectNodes("id").Item(0).InnerText;
                    }
                    else
                    {
                        currentFileID = "";
                    }

                    return currentFileID;
                }
                catch
                {
                    debugLog("ERROR", "getCurrentFileID: Invalid XML.");
                    return "";
                }
            }
        }

        /// <summary>
        /// Get target file's attribute.
        /// </summary>
        /// <param name="inUserId">Owner of siared folder.</param>
        public string getCurrentFileID(string currentFolderID, string currentFileName, string inUserId)
        {
            // Sends the same propfind for a file as getFileAttr. It differs only in the postData
            // call for shared owners and in not logging status 999.
            if (tokenString == "") return "";

            if (etagString == "") etagString = "system.new";
            string current_url;
            string result;

            string currentFileID;
            System.Xml.XmlDocument currentFileIDXml = new System.Xml.XmlDocument();
            currentFileIDXml.XmlResolver = null;

            //to get currentFileID
            if (string.IsNullOrEmpty(inUserId) || inUserId == userID)
            {
                current_url = "<propfind><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>"
                                + userID + "</userid><parent>" + currentFolderID + "</parent><find>"
                                + Obsaza.Utility.SimpleBase64.Encode(currentFileName) + "</find><type>system.file</type></propfind>";
            }
            else
            {
                current_url = "<propfind><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>"
                                + inUserId + "</userid><parent>" + currentFolderID + "</parent><find>"
                                + Obsaza.Utility.SimpleBase64.Encode(currentFileName) + "</find><type>system.file</type><isshared>1</isshared></propfind>";
            }

            result = postData(SURL1.infoRelayURL + "/find/propfind/", current_url, true);

            if (result.IndexOf("<status>2</status>") != -1)
            {
                CallApiStatus2OP();
                tokenString = "";
                currentFileIDXml = null;
                return "";
            }
            else if (result.IndexOf("<status>20</status>") != -1)
            {
                debugLog("Error", "propfind: status 20");
                CallApiStatusNeedResetPwd();
                return "";
            }
            else if (result.IndexOf("<status>999</status>") != -1)
            {
                currentFileIDXml = null;
                return "NETWORK_ERROR";//Network error
            }
            else if (result.IndexOf("<status>0</status>") == -1)
            {
                currentFileIDXml = null;
                return "";
            }
            else
            {
                try
                {
                    if (string.IsNullOrEmpty(result))
                    {
                        debugLog("ERROR", "getCurrentFileID propfind return null");
                        return "";
                    }
                    currentFileIDXml.LoadXml(result);
                    XmlNodeList currentFileIDXmlNode = currentFileIDXml.SelectNodes("propfind");
                    string result_type = currentFileIDXmlNode.Item(0).SelectNodes("type").Item(0).InnerText;

                    // For example, a reply whose type is "system.notfound" gives "", and any other
                    // type returns the text of its id element.
                    if (result_type == "system.notfound")
                        currentFileID = "";
                    else
                        currentFileID = currentFileIDXmlNode.Item(0).SelectNodes("id").Item(0).InnerText;
                    return currentFileID;
                }
                catch
                {
                    debugLog("ERROR", "getCurrentFileID: Invalid XML.");
                    return "";
                }

            }

        }

        #endregion

        #region registry and debug log


        /// <summary>
        /// Writes LockedFile under the user's OnProcessingUploadFile key. Any registry exception is
        /// swallowed, and the key is then left unclosed and unchanged.
        /// </summary>
        private void setLockedFile(string filepath, bool isBackup)
        {
            try
            {
                Microsoft.Win32.RegistryKey readkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\File\\OnProcessingUploadFile"));
                readkey.SetValue("LockedFile", filepath);
                readkey.Close();
                readkey = null;

                // An empty path means no file is locked. The progress values of the upload record
                // are then blanked as well.
                if (filepath == "")
                {
                    updateOnProcessingFileValue("OnProcessingUploadFile",
                                                "FilePath", "");
                    updateOnProcessingFileValue("OnProcessingUploadFile",
                                              "ProcessedSize", "");
                    updateOnProcessingFileValue("OnProcessingUploadFile",
                                                 "FileSize", "");
                    updateOnProcessingFileValue("OnProcessingUploadFile",
                                               "isBackup", "");
                    updateOnProcessingFileValue("OnProcessingUploadFile",
                                           "addTotal", "");

                    // isBackup chooses which second record is blanked. The backup record has three
                    // values, and the sync-folder record also has Direction.
                    if (isBackup)
                    {
                        updateOnProcessingFileValue("OnProcessingBackupFile",
                                                  "FilePath", "");
                        updateOnProcessingFileValue("OnProcessingBackupFile",
                                                  "ProcessedSize", "");
                        updateOnProcessingFileValue("OnProcessingBackupFile",
                                                 "FileSize", "");
                    }
                    else
                    {
                        updateOnProcessingFileValue("OnProcessingMySyncFolderFile",
                                                 "Direction", "");
                        updateOnProcessingFileValue("OnProcessingMySyncFolderFile",
                                                    "FilePath", "");
                        updateOnProcessingFileValue("OnProcessingMySyncFolderFile",
                                                  "ProcessedSize", "");
                        updateOnProcessingFileValue("OnProcessingMySyncFolderFile",
                                                 "FileSize", "");
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Returns "" when opening or reading the key throws. If the LockedFile value does not
        /// exist, GetValue yields null, so callers can get null as well as "".
        /// </summary>
        private string getLockedFile()
        {

            string filepath = "";

            try
            {
                Microsoft.Win32.RegistryKey readkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\File\\OnProcessingUploadFile"));
                filepath = (string)readkey.GetValue("LockedFile");
                readkey.Close();
                readkey = null;
            }
            catch
            {
            }

            return filepath;
        }

        #endregion

        /// <summary>
        /// Compares path with each value name under the user's BackupRule key, with case ignored
        /// through lowercasing in the current UI culture. For example, "C:\Docs" matches a value
        /// named "c:\docs". A failure while reading the registry gives false.
        /// </summary>
        private bool IsRoot(string path)
        {
            bool isBackupRoot = false;
            try
            {
                Microsoft.Win32.RegistryKey readkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupRule"));
                string[] valueNames = readkey.GetValueNames();
                for (int i = 0; i < valueNames.Length; i++)
                {
                    if (valueNames[i].Replace(Path.DirectorySeparatorChar, '\\').ToLower(CultureInfo.CurrentUICulture) == path.Replace(Path.DirectorySeparatorChar, '\\').ToLower(CultureInfo.CurrentUICulture))
                    {
                        isBackupRoot = true;
                        break;
                    }
                }
                readkey.Close();
                readkey = null;
            }
            catch
            {
            }
            return isBackupRoot;
        }

        /// <summary>
        /// A "0" from getBackupEnable stops both modes. Backup runs also stop when
        /// getRealBackEnable is false or the schedule window has closed. Sync runs stop when
        /// getDisableSync is "1". Any exception gives false, so the run goes on.
        /// </summary>
        private bool isStopOpNow(bool isBackup)
        {
            try
            {
                if (getBackupEnable() == "0")
                {
                    return true;
                }
                if (isBackup)
                {
                    if (!getRealBackEnable() || checkIfNeedDropBackupBecauseofScheduleStopTime())
                    {
                        return true;
                    }
                }
                else
                {
                    if (getDisableSync() == "1") return true;
                }

            }
            catch
            { }
            return false;
        }

        /// <summary>
        /// The schedule is read only when DisableBackupAutomation is "1". In every other case this
        /// returns false and never stops the run.
        /// </summary>
        private bool checkIfNeedDropBackupBecauseofScheduleStopTime()
        {
            if (getAutomation("DisableBackupAutomation") == "1")
            {
                // Opening the key happens outside the try block, so an exception here passes up to
                // the catch in isStopOpNow.
                Microsoft.Win32.RegistryKey readkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));
                string _day;
                string _starttime;
                string _stoptime;
                try
                {
                    _day = (string)readkey.GetValue("BackupDay");
                    _starttime = (string)readkey.GetValue("BackupStartTime");
                    _stoptime = (string)readkey.GetValue("BackupStopTime");
                }
                catch
                {
                    // If reading fails, the defaults allow every day from 00:00 to 23:59. The null
                    // checks below apply the same defaults to values that are missing.
                    _day = "1,2,3,4,5,6,7";
                    _starttime = "00:00";
                    _stoptime = "23:59";
                }
                if (_day == null) _day = "1,2,3,4,5,6,7";
                if (_starttime == null) _starttime = "00:00";
                if (_stoptime == null) _stoptime = "23:59";
                readkey.Close();
                readkey = null;

                string todayDay = Convert.ToString((int)System.DateTime.Now.DayOfWeek);
                // DayOfWeek gives Sunday as 0. Mapping it to 7 numbers the days Monday=1 through
                // Sunday=7 to match the stored list.
                if (todayDay == "0") todayDay = "7";

                // The time is built as zero-padded "HH:mm" so that comparing strings ordinally
                // matches clock order. This works only if the stored start and stop times use the
                // same 24-hour padded form.
                string todayTime = string.Format("{0:00}", System.DateTime.Now.Hour) + ":" + string.Format("{0:00}", System.DateTime.Now.Minute);

                // This is a substring test on the comma list, which works because every day is a
                // single digit.
                if (_day.Contains(Convert.ToString(todayDay)))
                {
                    // Both ends are inclusive. With start "09:00" and stop "18:00", the times
                    // "09:00", "14:05" and "18:00" keep the backup running (false), and "18:01"
                    // stops it (true).
                    if ((string.Compare(todayTime, _starttime) >= 0) && (string.Compare(todayTime, _stoptime) <= 0))//today time is between start time and stop time
                    {
                        return false;
                    }
                    else
                    {
                        return true;
                    }

                }
                else
                {
                    return true;
                }
            }
            else
            {
                return false;
            }
        }




        /// <summary>
        /// Check if file or folder exist on LorraVel
        /// </summary>
        /// <param name="isFolder"></param>
        /// <param name="id"></param>
        /// <param name="isBackup"></param>
        /// <param name="parentid"></param>
        /// <param name="inUserId"></param>
        /// <returns>1:Exist, 2:Not Exist, 3:Should not re-upload/delete next file/folder</returns>
        public int checkIfFileOrFolderInCloud(string isFolder, string id, bool isBackup, string parentid, string inUserId)
        {
            // An empty id sends no request and gives 3.
            if (string.IsNullOrEmpty(id))
            {
                return 3;
            }
            try
            {
                string current_url;
                // The same owner rule as in the propfind lookups picks the user id, but no shared
                // flag is added here.
                if (string.IsNullOrEmpty(inUserId) || inUserId == userID)
                {
                    current_url = "<getentryinfo><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><entryid>"
            + id + "</entryid><isfolder>" + isFolder
            + "</isfolder><userid>" + userID + "</userid></getentryinfo>";
                }
                else
                {
                    current_url = "<getentryinfo><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><entryid>"
            + id + "</entryid><isfolder>" + isFolder
            + "</isfolder><userid>" + inUserId + "</userid></getentryinfo>";
                }
                // isBackup is passed straight through as postData's third argument.
                string result = postData(SURL1.infoRelayURL + "/fsentry/getentryinfo/", current_url, isBackup);
                if (result.IndexOf("<status>0</status>") != -1)//OK
                {
                    //Get parent folder id from cloud
                    XmlDocument xml = new XmlDocument();
                    xml.XmlResolver = null;
                    xml.LoadXml(result);
                    XmlNodeList productV1 = xml.SelectNodes("getentryinfo");
                    // Reads the parent id that the cloud holds for the entry, so it can be
                    // compared with the parent the caller expects.
                    string cloudid = productV1.Item(0).SelectNodes("parent").Item(0).InnerText;

                    // A blank or whitespace parentid gives 3. A null parentid throws on Trim, and
                    // the outer catch also gives 3.
                    if (string.IsNullOrEmpty(parentid.Trim()))
                    {
                        return 3;
                    }

                    // Only numeric ids are compared. For example, "120" against a cloud "120"
                    // gives 1, and "120" against "87" gives 2, since the entry is not under the
                    // expected parent. A value such as "NETWORK_ERROR" is not numeric, so it gives
                    // 3.
                    if (IsNumeric(parentid) && IsNumeric(cloudid))
                    {
                        if (parentid != cloudid)
                        {
                            return 2;
                        }
                        else
                        {
                            return 1;
                        }
                    }
                    else
                    {
                        return 3;
                    }
                }
                else if (result.IndexOf("<status>218</status>") != -1)
                {
                    return 2;
                }
                else if (result.IndexOf("<status>219</status>") != -1)
                {
                    return 2;
                }
                // Any other status, including 2 and 999, gives 3.
                return 3;
            }
            catch
            {
                // Malformed XML, a missing getentryinfo or parent node, or a failed post all give
                // 3.
                return 3;
            }
        }
    }
}
