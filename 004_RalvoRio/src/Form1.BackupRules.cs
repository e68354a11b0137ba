/*
 * Loads and saves the user's backup, exclusion, business-folder and team-folder rules in the
 * registry, and hands changed paths to background bulk processing. loadBackupRules is the main
 * path. Under locker1 it reads the PC folder ID, computer sequence, folder name and schedule. It
 * then rebuilds the exclusion and backup lists from the BackupSetting subkeys, copies each entry
 * into the flat BackupExcluRule and BackupRule keys, and calls initBackupFolder when no usable PC
 * folder ID remains. The business and team loaders build local folder paths from webStoragePath
 * and the user ID, then register them through addSpecialFolder and setRegistryRules with type "1".
 * processNow matches a path against the backup, sync and special folder lists, drops repeats seen
 * within half a second, and starts a new BulkProcess on a background thread.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Data;
using System.Security;
using System.Xml;
using System.IO;
using Obsaza.Utility;
using RalvoRio.Lorravel;
using log4net;

namespace RalvoRio
{
	public partial class Form1 : Form
	{
		/// <summary>
		/// Does nothing unless Business_IsBusinessAccount is true. It fills in
		/// Business_BusinessFolderPath when empty and makes sure the folder exists. It then
		/// rebuilds specialFolderUnSyncPathList and adds one special folder per Business\Rule
		/// subkey. Last, it creates the shortcut and records the root as a type "1" backup rule.
		/// </summary>
		private void LoadBusinessFolderRule(string tUID)
		{
            if (Business_IsBusinessAccount == true)
			{
                if (string.IsNullOrEmpty(Business_BusinessFolderPath) == true)
				{
                    if (webStoragePath.EndsWith("\\"))
					{
                        Business_BusinessFolderPath = webStoragePath + tUID + "\\Project Space\\";
					}
					else
					{
                        Business_BusinessFolderPath = webStoragePath + "\\" + tUID + "\\Project Space\\";
					}
				}

                if (Business_BusinessFolderPath.EndsWith("\\")== false)
                    Business_BusinessFolderPath += "\\";

                mainLocalBusinessFolderPath = Business_BusinessFolderPath;
                if (Directory.Exists(mainLocalBusinessFolderPath) == false)
                {
                    Directory.CreateDirectory(mainLocalBusinessFolderPath);
                }

                // Cleared before the rules are read, so the list holds only this load's entries.
                // If the Rule key cannot be read, the list stays empty.
                specialFolderUnSyncPathList.Clear();

                //load business folder                
                try
                {
                    // Each subkey of Business\Rule is one rule. If opening or listing fails, the
                    // outer catch logs it and no business folders are added, but the shortcut and
                    // rule step below still runs.
                    RegistryKey rkROOT = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + tUID + @"\BackupSetting\Business\Rule"));            
                    string[] rules = rkROOT.GetSubKeyNames();

                    foreach (string rulename in rules)
                    {
                        // Each rule has its own try, so one bad rule is logged by name and skipped
                        // while the rest still load.
                        try
                        {
                            RegistryKey rkRule = rkROOT.OpenSubKey(rulename);
                            string localPath;
                            string display;
                            string EntryID;
                            string UserID;
                            string Privilege;
                            bool Bulletin;
                            long FileSizeLimit;
                            string DownTreeFileExt;                
                            localPath = "";
                            display = "";
                            EntryID = "";
                            UserID = "";
                            Privilege = "";
                            Bulletin = false;
                            FileSizeLimit = 0;                               
                            localPath = Business_BusinessFolderPath + rkRule.GetValue("EntryNameOrAlias", "");
                            display = (string)rkRule.GetValue("EntryNameOrAlias", "");
                            EntryID = (string)rkRule.GetValue("EntryID", "");
                            UserID = (string)rkRule.GetValue("UserID", "");
                            Privilege = (string)rkRule.GetValue("Privilege", "");                 
                            // Only the exact string "1" marks a bulletin; a missing value or any
                            // other text gives false. The values are cast to string, so they are
                            // expected to be stored as strings.
                            Bulletin = ((string)rkRule.GetValue("IsBulletin", "") == "1") ? true : false;
                            try
                            {
                                // Convert.ToInt64 accepts a numeric or string registry value.
                                // Anything it cannot convert becomes 0.
                                FileSizeLimit = Convert.ToInt64(rkRule.GetValue("FileSizeLimit", "0"));
                            }
                            catch
                            {
                                FileSizeLimit = 0;
                            }

                            // The extension filter takes ExtPositive when that value is non-empty.
                            // It falls back to ExtNegative only when ExtPositive is empty, and it
                            // is "" when both are empty; the two are never combined.
                            DownTreeFileExt = "";

                            if (string.IsNullOrEmpty((string)rkRule.GetValue("ExtPositive", "")) == false)
                            {
                                if (string.IsNullOrEmpty(DownTreeFileExt))
                                    DownTreeFileExt = DownTreeFileExt + (string)rkRule.GetValue("ExtPositive", "");
                                else
                                    DownTreeFileExt = DownTreeFileExt + ":" + (string)rkRule.GetValue("ExtPositive", "");
                            }
                            else if (string.IsNullOrEmpty((string)rkRule.GetValue("ExtNegative", "")) == false)
                            {
                                if (string.IsNullOrEmpty(DownTreeFileExt))
                                    DownTreeFileExt = DownTreeFileExt + (string)rkRule.GetValue("ExtNegative", "");
                                else
                                    DownTreeFileExt = DownTreeFileExt + ":" + (string)rkRule.GetValue("ExtNegative", "");
                            }

                           

                            // Colon-delimited list that starts and ends with ":". Example: value
                            // names "A" and "B" give ":A:B:"; with no names it stays ":".
                            string UnSyncBusinessRule = ":";
                            // RegistryKey.OpenSubKey returns null when the UnSyncBusinessRule
                            // subkey is absent. GetValueNames then throws, the empty catch
                            // swallows it, and the rule is still added with ":".
                            try
                            {
                                RegistryKey rkUnSyncRule = rkRule.OpenSubKey("UnSyncBusinessRule");
                                string[] ddd = rkUnSyncRule.GetValueNames();
                                foreach (string dddd in ddd)
                                {
                                    UnSyncBusinessRule = UnSyncBusinessRule + dddd + ":";
                                    specialFolderUnSyncPathList.Add((mainLocalBusinessFolderPath + rkRule.GetValue("EntryNameOrAlias", "") + @"\" + dddd + @"\").ToLower(System.Globalization.CultureInfo.CurrentCulture));
                                }
                            }
                            catch
                            {                               
                            }
                            addSpecialFolder(localPath, display, EntryID, UserID, Privilege, Bulletin, FileSizeLimit, DownTreeFileExt,UnSyncBusinessRule);
                        }
                        catch (Exception ex)
                        {
                            debugLog("ERROR", "LoadBusinessFolderRule load " + rulename + " error, message = " + ex.Message);
                        }
                    }
                }
                catch (Exception ex)
                {
                    debugLog("ERROR", "LoadBusinessFolderRule error, message = " + ex.Message);
                }

                // This step runs even if loading the rules failed, so the shortcut and root rule
                // are created either way.
                debugLog("INFO", "Create Business sc");
                debugLog("INFO", "mainLocalBusinessFolderPath:" + mainLocalBusinessFolderPath);
                try
                {
                    if (Directory.Exists(mainLocalBusinessFolderPath) == false)
                    {
                        Directory.CreateDirectory(mainLocalBusinessFolderPath);
                    }
                    debugLog("INFO", "createBusinessFolderShortCut s");
                    createBusinessFolderShortCut();
                    debugLog("INFO", "createBusinessFolderShortCut E");
                    string TeamFolderName = "";
                    TeamFolderName = (string)mainLocalBusinessFolderPath.Split('\\').GetValue(mainLocalBusinessFolderPath.Split('\\').Length - 2);
                    debugLog("INFO", "TeamFolderName:" + TeamFolderName);
                                       
                    debugLog("INFO", "mainLocalTeamFolderPath:" + mainLocalBusinessFolderPath);          
                    debugLog("INFO", "TeamFolderName:" + TeamFolderName);
                    if (mainLocalBusinessFolderPath.EndsWith(@"\"))
                        setRegistryRules("1", mainLocalBusinessFolderPath.Substring(0, mainLocalBusinessFolderPath.Length - 1));
                    else
                        setRegistryRules("1", mainLocalBusinessFolderPath);
                }
                catch (Exception ex)
				{
                    debugLog("ERROR", "createBusinessFolderShortCut ERROR:" + ex.Message);
                }  
			}
		}
		
        /// <summary>
        /// Works out the team folder path, by default webStoragePath\tUID\TeamFolder\. When a
        /// current user exists, a non-empty MyTeamFolderPath overrides it. If the team folder is
        /// enabled, it creates the folder and shortcut, adds the special folder and registers a
        /// type "1" rule. Otherwise it removes the shortcut.
        /// </summary>
        private void LoadTeamFolderRule(string tUID)
		{
            if (webStoragePath.EndsWith("\\"))
			{
				mainLocalTeamFolderPath = webStoragePath + tUID + "\\TeamFolder\\";
			}
			else
			{
                mainLocalTeamFolderPath = webStoragePath + "\\" + tUID + "\\TeamFolder\\";
			}
			
			if (!mainLocalTeamFolderPath.EndsWith("\\")) mainLocalTeamFolderPath += "\\";

            string localtfolder_path = "";
            string localtfolder_uid = "";   
         
            // The stored override is read only when getCurrentUser returns a non-empty name;
            // otherwise localtfolder_path stays "" and the default path is kept.
            if (getCurrentUser() != "")
            {
                RegistryKey rkRoot = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + tUID + @"\BackupSetting"));
                // GetValue without a default returns null for a missing value, which is why both
                // strings are checked for null below.
                localtfolder_uid = (string)rkRoot.GetValue("MyTeamFolderUID");
                localtfolder_path = (string)rkRoot.GetValue("MyTeamFolderPath");
                if (localtfolder_path != null)
                    if (localtfolder_path.EndsWith(@"\"))
                        localtfolder_path = localtfolder_path.Substring(0, localtfolder_path.Length - 1);
            }

            if (localtfolder_path != null && localtfolder_path != "")
            {
                mainLocalTeamFolderPath = localtfolder_path;

                if (!mainLocalTeamFolderPath.EndsWith("\\")) mainLocalTeamFolderPath += "\\";
            }
			debugLog("INFO", GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + tUID + @"\BackupSetting"));
            RegistryKey rkROOT = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + tUID + @"\BackupSetting"));
                        
			// The setting must be exactly "1" and PrivateTeamEnable must be true. A missing value
			// reads as "" and goes to the delete branch.
			if ((string)rkROOT.GetValue("MyTeamFolderEnabled", "") == "1" && this.PrivateTeamEnable == true)
			{
                debugLog("INFO", "Create team sc");
                debugLog("INFO", "mainLocalTeamFolderPath:" + mainLocalTeamFolderPath);
                try
                {
                    if (Directory.Exists(mainLocalTeamFolderPath) == false)
                    {
                        Directory.CreateDirectory(mainLocalTeamFolderPath);
                    }
                    debugLog("INFO", "createTeamFolderShortCut s");
                    createTeamFolderShortCut();
                    debugLog("INFO", "createTeamFolderShortCut E");
                    string TeamFolderName = "";
                    TeamFolderName = (string)mainLocalTeamFolderPath.Split('\\').GetValue(mainLocalTeamFolderPath.Split('\\').Length - 2);
                    debugLog("INFO", "TeamFolderName:" + TeamFolderName);


                    debugLog("INFO", "mainLocalTeamFolderPath:" + mainLocalTeamFolderPath);
                    debugLog("INFO", "TeamFolderName:" + TeamFolderName);
                    debugLog("INFO", "tfolderUID:" + localtfolder_uid);
                    debugLog("INFO", "MyTeamFolderID:" + (string)rkROOT.GetValue("MyTeamFolderID", ""));

                    addSpecialFolder(mainLocalTeamFolderPath, TeamFolderName, (string)rkROOT.GetValue("MyTeamFolderID", ""), localtfolder_uid, "FF", false, 0, "","");

                    if (mainLocalTeamFolderPath.EndsWith(@"\"))
                        setRegistryRules("1", mainLocalTeamFolderPath.Substring(0, mainLocalTeamFolderPath.Length - 1));
                    else
                        setRegistryRules("1", mainLocalTeamFolderPath);
                }
                catch (Exception ex)
				{
                    debugLog("ERROR", "createTeamFolderShortCut ERROR:" + ex.Message);
                }                
			}
			else
			{
                // Taken when the team folder is disabled or PrivateTeamEnable is false.
                debugLog("INFO", "delete team sc");
                deleteTeamFolderShortCut();
            }            
		}

        // IndexOf(type) stand for RuleType
		private void setRegistryExcluRules(string type, string key)
		{
            // Writes to the flat BackupExcluRule key for userID. The value name is the path and
            // the data is the type; loadBackupRules passes "0" for files and "1" for folders,
            // which carry a trailing backslash.
            RegistryKey rkROOT = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupExcluRule"), RegistryKeyPermissionCheck.ReadWriteSubTree);
            rkROOT.SetValue(key, type);
            rkROOT = null;
		}

		private void clearRegistryExcluRules()
		{
            // Deletes every value in the flat exclusion key, whatever its type. loadBackupRules
            // calls this before rebuilding the key.
            RegistryKey rkROOT = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupExcluRule"), RegistryKeyPermissionCheck.ReadWriteSubTree);
            string[] valuenames = rkROOT.GetValueNames();
            for (int i = 0; i < valuenames.Length; i++)
            {
                rkROOT.DeleteValue(valuenames[i]);
            }
            rkROOT = null;
		}

        // IndxoOf(Backup) stand for RuleType
        private void clearRegistryRules(string type)
        {
            // Deletes only values whose data equals type. Clearing "0" therefore keeps the "1"
            // entries written by the business and team loaders.
            RegistryKey rkROOT = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupRule"), RegistryKeyPermissionCheck.ReadWriteSubTree);
            string[] valuenames = rkROOT.GetValueNames();
            for (int i = 0; i < valuenames.Length; i++)
            {
                if ((string)rkROOT.GetValue(valuenames[i]) == type)
                    rkROOT.DeleteValue(valuenames[i]);
            }
            rkROOT = null;
        }

		private void setRegistryRules(string type, string key)
		{
            // SetValue overwrites a value of the same name, so registering a path twice leaves one
            // entry with the latest type.
            RegistryKey rkROOT = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupRule"), RegistryKeyPermissionCheck.ReadWriteSubTree);
            rkROOT.SetValue(key, type);
            rkROOT = null;
		}

		/// <summary>
		/// Acts only when path exactly matches, case-sensitively, an entry in the loaded exclusion
		/// list. It then deletes path plus a backslash from both the flat key and
		/// BackupSetting\BackupExcluRule.
		/// </summary>
		private void clearBackupExcluRule(string path)
		{
            try
            {
                for (int i = 0; i < backupExcludeFolderListCount; i++)
                {
                    if (path == backupExcludeFolderLocalPathList[i])
                    {
                        try
                        {
                            RegistryKey rkROOT = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupExcluRule"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                            // DeleteValue throws when the name is absent. That lands in the inner
                            // catch, which logs it, and the loop goes on to the next index; break
                            // is reached only after both deletions succeed.
                            rkROOT.DeleteValue(path + "\\");
                            rkROOT = null;
                            rkROOT = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupSetting\BackupExcluRule"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                            rkROOT.DeleteValue(path + "\\");
                            rkROOT = null;
                            break;
                        }
                        catch (Exception ex)
                        {
                            debugLog("ERROR","clearBackupExcluRule Error. " + ex.Message);
                        }
                    }
                }
            }
            catch
            {
            }
		}

        /// <summary>
        /// Returns ComputerNickname when set, otherwise Environment.MachineName. Only a missing
        /// (null) nickname falls back, so an empty nickname is returned as "". Any exception also
        /// falls back to the machine name.
        /// </summary>
        string getMachineName()
		{
			try
			{
                RegistryKey rkROOT = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupSetting"));
				
				string BackupFolderName = (string)rkROOT.GetValue("ComputerNickname");
				rkROOT = null;
				if (BackupFolderName == null) 
					return Environment.MachineName;
				else
					return BackupFolderName;
			}
			catch
			{
				return Environment.MachineName;
			}
		}

		/// <summary>
		/// The whole body runs under locker1, so concurrent reloads are serialised. Order matters:
		/// the identity and schedule come first, then the exclusion rules, then the backup rules
		/// (initBackupFolder returns at once when none are loaded), and last the server
		/// initialisation.
		/// </summary>
		private void loadBackupRules()
		{
            lock (locker1)
            {
                debugLog("INFO", "Entering loadBackupRules");
                PCFolderID = getBackupSettingValue("PCFolderID");
                try
                {
                    // File.CreateText overwrites PCID.txt each time. A failure to write it is
                    // ignored and does not stop the load.
                    System.IO.StreamWriter sw = File.CreateText(mirrorFolderPath + @"\PCID.txt");
                    sw.WriteLine(PCFolderID);
                    sw.Flush();
                    sw.Close();
                    sw.Dispose();
                    sw = null;
                }
                catch (Exception)
                {

                }
                
                ComputerSeq = getBackupSettingValue("ComputerSeq");

                backupFolderName = getBackupSettingValue("BackupFolderName");

                // On first use the folder name is empty, so it is set to the current machine name
                // and saved.
                if (backupFolderName == "")
                {
                    backupFolderName = getMachineName();
                    setBackupSettingValue("BackupFolderName", backupFolderName);
                }

                if (backupFolderName != getMachineName())
                {
                    PCFolderID = "-10000";
                    this.setPCFolderID("-10000");
                    backupFolderName = getMachineName();
                    setBackupSettingValue("BackupFolderName", backupFolderName);
                }

                RegistryKey rkROOT = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel" + "\\" + userID + "\\BackupSetting"));
                
                try
                {
                    // Any exception while reading uses the defaults, and a missing single value is
                    // defaulted below. The defaults allow all seven day numbers and the full 00:00
                    // to 23:59 window.
                    backupDay = (string)rkROOT.GetValue("BackupDay");
                    backupStartTime = (string)rkROOT.GetValue("BackupStartTime");
                    backupStopTime = (string)rkROOT.GetValue("BackupStopTime");
                }
                catch
                {
                    backupDay = "1,2,3,4,5,6,7";
                    backupStartTime = "00:00";
                    backupStopTime = "23:59";
                }
                
                if (backupDay == null) backupDay = "1,2,3,4,5,6,7";
                if (backupStartTime == null) backupStartTime = "00:00";
                if (backupStopTime == null) backupStopTime = "23:59";

                rkROOT = null;

				debugLog("INFO", "load schedule backup info ok.");
                debugLog("INFO", "backupDay=" + backupDay);
                debugLog("INFO", "backupStartTime=" + backupStartTime);
                debugLog("INFO", "backupStopTime=" + backupStopTime);

                try
				{
                    // When getPCFolderID reports "NOT_EXIST", the ID is reset and the method
                    // returns early. The exclusion and backup lists are not rebuilt in this call.
                    if (getPCFolderID() == "NOT_EXIST")
                    {
                        debugLog("ERROR", "PC Folder does not exist. Recovering...");
                        setPCFolderID("-10000");
                        PCFolderID = "-10000";
                        return;
                    }
                }
                catch
                {
                    debugLog("ERROR", "Recover error.");
                }
				try
				{
					// Reads the syncProcess1 field. When the running process holds a different ID
					// and last failed with "NOT_EXIST", its PC folder ID and backup folder name
					// are adopted.
					if (syncProcess1 != null)
					{
						if (this.PCFolderID != syncProcess1.PCFolderID && syncProcess1.lasterror == "NOT_EXIST")
						{
							debugLog("INFO", "PCFolderID = " + this.PCFolderID + " SPCFolderID = " + syncProcess1.PCFolderID);
							debugLog("INFO", "backupFolderName = " + this.backupFolderName + " SbackupFolderName = " + syncProcess1.BackupFolderName);
							this.setPCFolderID(syncProcess1.PCFolderID);
							this.PCFolderID = syncProcess1.PCFolderID;
							this.backupFolderName = syncProcess1.BackupFolderName;
						}
					}
				}
				catch
				{
                    debugLog("ERROR", "Update Error. ");
				}

				try
                {
                    // load backup exclude folder
                    debugLog("INFO", "load ExcludeRuleTable.");
                    // Resets the count and clears the flat key before refilling. Entries fill
                    // slots from index 0 in the order GetValueNames returns.
                    this.backupExcludeFolderListCount = 0;
                    clearRegistryExcluRules();
                    rkROOT = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel" + "\\" + userID + "\\BackupSetting\\BackupExcluRule"));
                    string[] valuenames = rkROOT.GetValueNames();
                    for (int i = 0; i < valuenames.Length; i++)
                    {
                        this.backupExcludeFolderLocalPathList[i] = valuenames[i];
                        this.backupExcludeFolderDisplayList[i] = Path.GetFileName(valuenames[i]);
                        this.backupExcludeFolderIDList[i] = "";
                        this.backupExcludeFolderListCount++;

                        // An existing file is stored as type "0" unchanged. Anything else, a
                        // folder or a missing path, is stored as type "1" with a backslash added.
                        // Example: folder "C:\Data\tmp" becomes value "C:\Data\tmp\" = "1".
                        if (File.Exists(this.backupExcludeFolderLocalPathList[i]))
                            setRegistryExcluRules("0", this.backupExcludeFolderLocalPathList[i]);
                        else
                        {
                            setRegistryExcluRules("1", this.backupExcludeFolderLocalPathList[i] + "\\");
                        }
                    }
                }
                catch (Exception ex)
                {
                    // On failure, PCFolderID becomes "-10000" and ComputerSeq "". This leads to
                    // initBackupFolder at the end when backup is enabled.
                    debugLog("ERROR", "program error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);

                    PCFolderID = "-10000";
                    ComputerSeq = "";
                }				
                		
				try
				{
                    // load backup folder
                    debugLog("INFO", "load RuleTable.");
                    backupFolderListCount = 0;
                    // Only type "0" entries are cleared, so the "1" entries written by the
                    // business and team loaders stay.
                    clearRegistryRules("0");

                    rkROOT = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel" + "\\" + userID + "\\BackupSetting\\BackupRule"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                    string[] valuenames = rkROOT.GetValueNames();
                    for (int i = 0; i < valuenames.Length; i++)
                    {
                        debugLog("INFO", "Add Rule: " + valuenames[i]);
                        // Paths that are neither a file nor a folder are deleted from
                        // BackupSetting\BackupRule, which is why that key is opened read-write.
                        // The count advances only for existing paths, so the arrays stay packed.
                        // Example: A exists, B missing, C exists gives slot 0 = A, slot 1 = C,
                        // count 2, and B is deleted.
                        if (File.Exists(valuenames[i]) || Directory.Exists(valuenames[i]))
                        {
                            debugLog("INFO", "Existed Rule: " + valuenames[i]);
                            backupFolderLocalPathList[backupFolderListCount] = valuenames[i];
                            backupFolderDisplayList[backupFolderListCount] = Path.GetFileName(backupFolderLocalPathList[backupFolderListCount]);
                            backupFolderIDList[this.backupFolderListCount] = "";
                            // Backup paths go into the flat key as type "0" with no trailing
                            // backslash, next to the type "1" special-folder entries.
                            setRegistryRules("0", backupFolderLocalPathList[backupFolderListCount]);
                            addBackupFolder(backupFolderLocalPathList[backupFolderListCount], "");
                            this.backupFolderListCount++;
                        }
                        else
                        {
                            debugLog("BACKUPINFO", "Scan a backup item " + valuenames[i] + " not Exists");
                            rkROOT.DeleteValue(valuenames[i]);
                        }
                    }
                }
                catch (Exception ex)
                {
                    debugLog("ERROR", "program error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);

                    PCFolderID = "-10000";
                    ComputerSeq = "";
                }

				// if not initialize yet, call initBackupFolder()
				try
				{
					if (this.getRealBackEnable() == true)
					{
						UInt64 PCFolderID1 = 0;
						try
						{
							// An ID that does not convert counts as 0. Example: "-10000" throws
							// OverflowException, becomes 0, and triggers initBackupFolder; a null
							// ID also converts to 0.
							PCFolderID1 = Convert.ToUInt64(this.PCFolderID);
						}
						catch
						{
							PCFolderID1 = 0;
						}

						if (PCFolderID1 == 0)
						{
							debugLog("INFO", "Call initBackupFolder()");
							initBackupFolder();
							debugLog("INFO", "initBackupFolder() complete. PCFolderID = " + this.PCFolderID + ", ComputerSeq = " + this.ComputerSeq + ", backupFolderName = " + this.backupFolderName);
						}
					}
				}
				catch (Exception ex)
				{
					debugLog("ERROR", "program error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);

					PCFolderID = "-10000";
					ComputerSeq = "";
				}
            }
		}

		/// <summary>
		/// Returns at once when backup is disabled or no backup folders are loaded. Otherwise it
		/// asks the relay server to create the PC folder and stores the returned ID through
		/// setPCFolderID.
		/// </summary>
		private void initBackupFolder()
		{	
			if (this.getRealBackEnable() == false) return;
			if (this.backupFolderListCount == 0) return;

            try
            {
                string token = getToken(true);
                string scrip = "0";

                string strPost = "";
                string buffer = "";
                XmlDocument doc = new XmlDocument();
                // A new GUID is saved before posting, so ComputerSeq changes even when the request
                // then fails.
                ComputerSeq = System.Guid.NewGuid().ToString();
                setBackupSettingValue("ComputerSeq", ComputerSeq);

                XmlNodeList nl;
                // Seconds since unix_start_time. Convert.ToUInt32 throws for negative or too-large
                // values, and the outer catch logs that.
                string time_unix = Convert.ToString(Convert.ToUInt32((System.DateTime.Now - unix_start_time).TotalSeconds));

                // The request is built by string concatenation. The display name is
                // SimpleBase64-encoded, and the same timestamp fills all three time fields.
                strPost = "<create>" +
                    "<token>" + token + "</token>" +
                    "<scrip>" + scrip + "</scrip>" +
                    "<userid>" + userID + "</userid>" +
                    "<isencrypted>0</isencrypted>" +
                    "<display>" + SimpleBase64.Encode(getMachineName()) + "</display>" +
                    "<attribute>" +
                    "<creationtime>" + time_unix + "</creationtime>" +
                    "<lastaccesstime>" + time_unix + "</lastaccesstime>" +
                    "<lastwritetime>" + time_unix + "</lastwritetime>" +
                    "</attribute>" +
                    "<issharing>0</issharing>" +
                    "<computerseq>" + ComputerSeq + "</computerseq>" +
                    "<createnew>0</createnew>" +
                    "</create>";


                buffer = postData(SURL1.infoRelayURL + "/folder/initbackup/", strPost);

                // An empty reply or "999" counts as failure: it is logged and PCFolderID is left
                // unchanged.
                if (buffer == "" || buffer == "999")
                {
                    debugLog("Error", "initBackupFolder: empty XML from " + SURL1.infoRelayURL + "/folder/initbackup/\n"  + strPost + "\n" + buffer);
                    return;
                }

                // The raw reply is searched for status tags before any XML parsing. Status 2 calls
                // OpenIdLoginStatus2OP, which may exit the application. Status 241 sets
                // PCOverLimit to "1" and resets the ID to "-10000".
                if(buffer.IndexOf("<status>2</status>") !=  -1)
                {
                    OpenIdLoginStatus2OP();
                    token = "";
                    scrip = "";
                }
                else if (buffer.IndexOf("<status>241</status>") != -1)
                {
                    RegistryKey rkROOT = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel" + "\\" + userID + @"\BackupSetting"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                    rkROOT.SetValue("PCOverLimit", "1");
                    rkROOT = null;
                    debugLog("Error", "initBackupFolder: Backuped computers exceed limits!");
                    PCFolderID = "-10000";
                    this.setPCFolderID("-10000");
                }
                else
                {
                    // Expects a root <create> element holding <scrip> and <id>. A missing node
                    // throws NullReferenceException, which the catch logs. The <id> text becomes
                    // the new PCFolderID.
                    doc.LoadXml(buffer);
                    nl = doc.SelectNodes("create");
                    scrip = nl.Item(0).SelectNodes("scrip").Item(0).InnerText;
                    PCFolderID = nl.Item(0).SelectNodes("id").Item(0).InnerText;
                    this.setPCFolderID(PCFolderID);
                    setBackupSettingValue("BackupFolderName", backupFolderName);
                    debugLog("INFO", "initBackupFolder: Initialize backup successfully.");
                }
            }
            catch (Exception ex)
            {
                debugLog("Error", "initBackupFolder: Unexcepted Error." + ex.Message + ":" + ex.StackTrace );
            }
		}

		/// <summary>
		/// Acts only when PrivateOpenIDLogin is true. It blanks the OIDRR and USERPASSWORD values
		/// and exits the application; a failure while blanking is ignored and the exit still
		/// happens.
		/// </summary>
		private void OpenIdLoginStatus2OP()
		{
			if (PrivateOpenIDLogin == true)
			{
				RegistryKey registryKey;
				try
				{
					registryKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"), RegistryKeyPermissionCheck.ReadWriteSubTree);
					registryKey.SetValue("OIDRR", "");
					registryKey.SetValue("USERPASSWORD", "");						
				}
				catch
				{
				}

				registryKey = null;

                debugLog("Error", "F1 OpenIdLoginStatus2OP End App1");
				Application.Exit();
			}
		}

        /// <summary>
        /// When isBackupNowItem is false, the path must match a backup folder, the main sync folder
        /// or a special folder, using a case-insensitive prefix test; otherwise it returns. It then
        /// drops repeat events and starts a new BulkProcess thread for the path.
        /// </summary>
        void processNow(string path, bool isBackupNowItem, string FromEvent)
        {
            bool IsMatchBackupFolder = false;
            bool IsBackupSyncFolder = false;
            debugLog("Info", "process now:" + path);
			try
			{
				int folderID = 0;
				if (isBackupNowItem == false)
				{// not in backup list
					for (int i = 0; i < this.backupFolderListCount; i++)
					{
						string cmpPath = this.backupFolderLocalPathList[i];
						// Existing folders get a separator added, so "C:\Data" does not match
						// "C:\Database\x". File paths and paths that no longer exist are compared
						// as they are.
						if (File.Exists(this.backupFolderLocalPathList[i]))
						{
						}
						else if (Directory.Exists(backupFolderLocalPathList[i]))
							cmpPath = cmpPath + Path.DirectorySeparatorChar;

						if (path.ToLower().StartsWith(cmpPath.ToLower()))
						{
							IsMatchBackupFolder = true;
							IsBackupSyncFolder = true;
							folderID = i;
							break;
						}
					}

					// The sync and special-folder checks run after a backup match and set
					// IsBackupSyncFolder to false. A path under both a backup folder and the sync
					// folder is therefore handled as a sync item.
					if (path.ToLower().StartsWith(this.mainSyncFolderPath.ToLower()))
					{
						IsMatchBackupFolder = true;
						IsBackupSyncFolder = false;
					}

					for (int i = 0; i < specialFolderListCount; i++)
					{
						if (path.ToLower().StartsWith(this.specialFolderLocalPathList[i].ToLower()))
						{
							IsMatchBackupFolder = true;
							IsBackupSyncFolder = false;
							folderID = i;
							break;
						}
					}
					if (IsMatchBackupFolder == false) return;
				}

                debugLog("Info", "trigger process 0:" + path);

                if (isBackupNowItem == false) // sync or backup, inlastCommand == null
                {
                    #region 重覆事件
                    // 5000000 ticks is 0.5 seconds, since a tick is 100 ns. The same path seen
                    // again within that window is dropped.
                    if (lastEvent == "CREATE|" + path && (DateTime.Now.Ticks - lastEventTime) < 5000000)
                    {
                        debugLog("Info", "double create");
                        debugLog("Info", "CREATE|" + path);
                        return;
                    }
                    else if (lastEvent == "CHANGE|" + path && (DateTime.Now.Ticks - lastEventTime) < 5000000)
                    {
                        debugLog("Info", "double change");
                        debugLog("Info", "CHANGE|" + path);
                        return;
                    }
                    else if (lastEvent == "RENAME|" + path && (DateTime.Now.Ticks - lastEventTime) < 5000000)
                    {
                        debugLog("Info", "double rename");
                        debugLog("Info", "RENAME|" + path);
                        return;
                    }
                    else if (!string.IsNullOrEmpty(lastEvent) && path.ToLower().StartsWith(lastEvent.ToLower().Split('|')[1]) &&
                            (DateTime.Now.Ticks - lastEventTime) < 5000000)
                    {
                        debugLog("Info", "double something");
                        return;
                    }

                    lastEvent = "CREATE|" + path; // CREATE 是強制修改PATH，所以強制寫一個 CREATE 來代表兩個動作的 ....
                    lastEventTime = DateTime.Now.Ticks;
                    #endregion 
                }
				
                string parentFolderID = "";

                // This local instance hides the syncProcess1 field. Each call builds its own
                // BulkProcess and copies the form's settings into it before the thread starts.
                BulkProcess syncProcess1 = new BulkProcess(ref OBPD,ref SURL1);
                syncProcess1.languageString = languageString;
                syncProcess1.Business_BusinessFolderPath = Business_BusinessFolderPath;
                syncProcess1.inlastCommand = inlastCommand;
				
				try
				{
                    syncProcess1.strNotExist = replaceLanguage_GetWording("collaboration_non_existent");
                }
                catch
                {
                    syncProcess1.strNotExist = "Non-existent";
                }
                syncProcess1.PrivateCollaborationEnable = PrivateCollaborationEnable;
                syncProcess1.PrivateOpenIDLogin = PrivateOpenIDLogin;
                syncProcess1.HomeCloud_isHomeCloud = HomeCloud_isHomeCloud;
                syncProcess1.MaxReplaceKeyLength = MaxReplaceKeyLength;
                syncProcess1.ReplaceKeyPreFixLength = ReplaceKeyPreFixLength;
                syncProcess1.strWorkID = strWorkID;
                syncProcess1.strProductFullName = strProductFullName;
                syncProcess1.strPanelAPFileName = strPanelAPFileName;
                syncProcess1.strProductName = strProductName;
                syncProcess1.stringProgKey = stringProgKey;
                syncProcess1.inMainLocalCollaborationPath = mainLocalCollaborationPath;
                syncProcess1.inMainLocalTeamFolderPath = mainLocalTeamFolderPath;
                syncProcess1.strEventType = FromEvent;
                syncProcess1.strErrMsg242 = replaceLanguage_GetWording("collaboration_over_limit");
				this.initBulkProcess(handleAAA, syncProcess1);

                debugLog("Info", "trigger process:" + path);

                // A "0" presentation entry is written only when the path has none, so an existing
                // state is kept.
                if (getPresentation(path, IsBackupSyncFolder) == "")
                    setPresentation(path, "0", IsBackupSyncFolder); // insert a running state

                // create and run the thread

                // asynchronizely run process
                syncProcess1.triggerfullPath = path;
                // parentFolderID stays "" here, so triggerProcess gets an empty parent ID.
                syncProcess1.triggerParentFolderID = parentFolderID;
                syncProcess1.triggerBackupStatus = IsBackupSyncFolder;
                syncProcess1.isBackupNowItem = isBackupNowItem;

                // All trigger fields are set before Start. The thread is a background thread, so
                // it does not keep the process alive on exit, and processNow returns without
                // waiting.
                new System.Threading.Thread(new System.Threading.ThreadStart(syncProcess1.triggerProcess))
                {
                    IsBackground = true
                }.Start();
            }
            catch (Exception ex)
            {
                debugLog("ERROR", "processNow err: " + ex.Message);
            }
        }        

        /// <summary>
        /// Returns null when LastDownloadFile is missing, because GetValue is called without a
        /// default. Returns "" only when an exception occurs.
        /// </summary>
        string getLastDownloadFile()
        {
            try
            {
                string LastDownloadFile = "";
                RegistryKey rkROOT = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel" + @"\" + userID + @"\BackupSetting\"));
                LastDownloadFile = (string)rkROOT.GetValue("LastDownloadFile");
                rkROOT = null;
                return LastDownloadFile;
            }
            catch
            {
                return "";
            }
        }

		/// <summary>
		/// Rename overload. It marks the new full path with presentation "0", then resets to "0"
		/// the ChangeSeq value of the first special folder whose path prefixes it, matched
		/// case-sensitively.
		/// </summary>
		private void fsw_ReadOnlyItemEventHandler(object sender, RenamedEventArgs e)
		{
            try
            {
                this.debugLog("INFO", "fsw_ReadOnlyItemEventHandler 2:" + e.FullPath);
                setMirrorValue("PRESENTATION", e.FullPath, "0", false);

                for (int j = 0; j < specialFolderListCount; j++)
                {
                    string spPath = specialFolderLocalPathList[j];
                    if (e.FullPath.StartsWith(spPath))
                    {
                        RegistryKey rkReg = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel" + @"\" + userID + @"\ChangeSeq"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                        // The ChangeSeq value is keyed by display name, so special folders with
                        // the same display name share one entry.
                        rkReg.SetValue(specialFolderDisplayList[j], "0");
                        rkReg.Close();
                        rkReg = null;
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                debugLog("ERROR", "fsw_ReadOnlyItemEventHandler err: " + ex.Message);
            }
		}
        /// <summary>
        /// Same as the rename overload, for FileSystemEventArgs events: mark the path "0", then
        /// reset the ChangeSeq of the first special folder that prefixes it.
        /// </summary>
        private void fsw_ReadOnlyItemEventHandler(object sender, FileSystemEventArgs e)
        {
            try
            {
                debugLog("INFO", "fsw_ReadOnlyItemEventHandler 1:" + e.FullPath);
                setMirrorValue("PRESENTATION", e.FullPath, "0", false);

                for (int j = 0; j < specialFolderListCount; j++)
                {
                    string spPath = specialFolderLocalPathList[j];
                    if (e.FullPath.StartsWith(spPath))
                    {
                        RegistryKey rkReg = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel" + @"\" + userID + @"\ChangeSeq"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                        rkReg.SetValue(specialFolderDisplayList[j], "0");
                        rkReg.Close();
                        rkReg = null;
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                debugLog("ERROR", "fsw_ReadOnlyItemEventHandler err: " + ex.Message);
            }
        }	
	}
}
