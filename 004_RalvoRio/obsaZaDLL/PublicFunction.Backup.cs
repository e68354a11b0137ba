using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using Obsaza.Utility;

namespace obsaZaDLL
{
    /// <summary>
    /// The user's backup rules, exclusions and flags, kept where the sync program reads them
    /// (USR\BackupRule, USR\BackupExcluRule, BS\BackupRule, BS\BackupExcluRule, BS\*, USR\BackupNow),
    /// and the mirror files (.awo) it writes beside its mirror folders.
    /// </summary>
    public partial class PublicFunction
    {
        /// <summary>Where a path lies: in a sync folder, under a backup rule, in the team or the business folder.</summary>
        public struct RuleType
        {
            public bool isSync;
            public bool isBackup;
            public bool isTeam;
            public bool isBusiness;
        }

        public class VBNetXcopyReturn
        {
            public bool CopyOK;
            public List<string> ErrorMsg = new List<string>();
        }

        private const int MaxReplaceKeyLength = 150;
        private const int ReplaceKeyPreFixLength = 100;

        public string Backup_ExcludeFileType_SplitChar = "|";

        private string UserKey(string sub) { return BaseKey + "\\" + UserID() + sub; }

        private string GetSetting(string name) { return GetUserValue("\\" + UserID() + "\\BackupSetting", name); }

        private void SetSetting(string name, string value) { SetUserValue("\\" + UserID() + "\\BackupSetting", name, value); }

        /// <summary>The parent folder without a trailing "\", in the '\' form whether the item exists or not (as the sync program's FSIO_GetFItemParentFolderPath, which writes the mirror files' PATHKEY).</summary>
        public string GetParentPathFromPath(string inPath)
        {
            string path = inPath.Replace(Path.DirectorySeparatorChar, '\\');
            try
            {
                if (path.EndsWith("\\")) path = path.Substring(0, path.Length - 1);
                if (File.Exists(path) || Directory.Exists(path)) path = Directory.GetParent(path).FullName.Replace(Path.DirectorySeparatorChar, '\\');
                else path = path.Substring(0, path.LastIndexOf("\\"));
            }
            catch { }
            return path;
        }

        /// <summary>The last part of the path (as the sync program's FSIO_GetFItemName).</summary>
        public string GetNameFromPath(string inPath)
        {
            string path = inPath;
            try
            {
                if (path.EndsWith("\\")) path = path.Substring(0, path.Length - 1);
                if (File.Exists(path)) path = Path.GetFileName(path);
                else if (Directory.Exists(path)) path = path.Substring(Directory.GetParent(path).FullName.Length + 1);
                else path = path.Substring(path.LastIndexOf("\\") + 1);
            }
            catch { }
            return path;
        }

        /// <summary>A name as a key of the mirror files: '=', '[' and ']' escaped, '\' dropped.</summary>
        public string Backup_FixRealPathToIniPath(string name)
        {
            return name.Replace("=", "*?").Replace("[", "*<").Replace("]", "*>").Replace("\\", "");
        }

        public string IniReadValue(string section, string key, string defaultValue, string file)
        {
            string value = new IniFile(file).IniReadValue(section, key);
            return value == "" ? defaultValue : value;
        }

        /// <summary>
        /// The mirror folder of a folder: &lt;drive&gt;:\aws\&lt;WORKID&gt;\&lt;folder without ':'&gt;, the first
        /// 100 characters replaced by their CRC32 when the folder is longer than 150.
        /// </summary>
        public string Backup_GetRealAWOPath(string folder, bool isBackup)
        {
            string key = folder.Replace(":", "");
            if (key.Length > MaxReplaceKeyLength)
                key = Convert.ToString(CRC32.CalcCRC32Byte(System.Text.Encoding.Unicode.GetBytes(key.Substring(0, ReplaceKeyPreFixLength).ToLower(CultureInfo.CurrentCulture)))) + "_" + key.Substring(ReplaceKeyPreFixLength);
            return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).Substring(0, 1) + ":\\aws\\" + ProductValue("WORKID") + "\\" + key;
        }

        private string MirrorFile(string item)
        {
            return Backup_GetRealAWOPath(GetParentPathFromPath(item), false) + "\\.awo\\" + UserID() + "_-10000_info.eeesync";
        }

        /// <summary>path is folder or lies in it; '/' and '\' are one separator, case is ignored.</summary>
        private static bool IsUnder(string path, string folder)
        {
            if (string.IsNullOrEmpty(folder)) return false;
            string p = path.Replace('/', '\\').TrimEnd('\\').ToLower(CultureInfo.CurrentUICulture);
            string f = folder.Replace('/', '\\').TrimEnd('\\').ToLower(CultureInfo.CurrentUICulture);
            return p == f || p.StartsWith(f + "\\");
        }

        private string[] ValueNames(string path)
        {
            try
            {
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(GetRealProductCurrentUserRegPath(path), false))
                    return key == null ? new string[0] : key.GetValueNames();
            }
            catch { return new string[0]; }
        }

        /// <summary>
        /// isSync: in the sync folder or a folder the sync program keeps as a type "1" rule (team,
        /// business, collaboration and extra sync folders); isBackup: a type "0" rule (a backup item)
        /// or under one; isTeam / isBusiness: in the team / business folder.
        /// </summary>
        public RuleType CheckPathRuleType(string path)
        {
            RuleType rule = new RuleType();
            rule.isSync = IsUnder(path, SyncFolderPath);
            try
            {
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(GetRealProductCurrentUserRegPath(UserKey("\\BackupRule")), false))
                    if (key != null)
                        foreach (string name in key.GetValueNames())
                        {
                            if (!IsUnder(path, name)) continue;
                            if (Convert.ToString(key.GetValue(name)) == "1") rule.isSync = true;
                            else rule.isBackup = true;
                        }
            }
            catch { }
            rule.isTeam = IsUnder(path, GetSetting("MyTeamFolderPath"));
            rule.isBusiness = IsUnder(path, GetUserValue("\\" + UserID() + "\\BackupSetting\\Business", "MyBusinessFolderPath"));
            return rule;
        }

        private static DriveType TypeOfDrive(string path)
        {
            try { return new DriveInfo(Path.GetPathRoot(path)).DriveType; }
            catch { return DriveType.Unknown; }
        }

        public bool Backup_IsLocalDiskPath(string path) { return TypeOfDrive(path) == DriveType.Fixed; }

        public bool Backup_IsUSBDiskPath(string path) { return TypeOfDrive(path) == DriveType.Removable; }

        /// <summary>The fixed drives, lower case without the "\" ("c:").</summary>
        public ArrayList Backup_LocalDisk
        {
            get
            {
                ArrayList disks = new ArrayList();
                foreach (DriveInfo d in DriveInfo.GetDrives())
                    if (d.DriveType == DriveType.Fixed) disks.Add(d.Name.TrimEnd('\\').ToLower(CultureInfo.InvariantCulture));
                return disks;
            }
        }

        /// <summary>The file types left out of the backup, "|"-separated (BS\ExcludeFileType).</summary>
        public string Backup_ExcludeFileType
        {
            get { return GetSetting("ExcludeFileType"); }
            set { SetSetting("ExcludeFileType", value); }
        }

        public bool Backup_IsExcludeFileList(string path)
        {
            string ext = Path.GetExtension(path).Replace(".", "").ToLower(CultureInfo.InvariantCulture);
            if (ext == "") return false;
            foreach (string type in Backup_ExcludeFileType.Split(Backup_ExcludeFileType_SplitChar[0]))
                if (type.Trim().ToLower(CultureInfo.InvariantCulture) == ext) return true;
            return false;
        }

        /// <summary>
        /// The path is an exclusion the sync program keeps in USR\BackupExcluRule (folders with a
        /// trailing "\"); withParents also counts a path under an excluded folder.
        /// </summary>
        public bool Backup_IsInExcludeRule(string path, bool withParents)
        {
            foreach (string name in ValueNames(UserKey("\\BackupExcluRule")))
                if (string.Equals(name.TrimEnd('\\'), path.TrimEnd('\\'), StringComparison.CurrentCultureIgnoreCase) || (withParents && IsUnder(path, name)))
                    return true;
            return false;
        }

        /// <summary>Removes the value path or path\ from key (value names match without regard to case).</summary>
        private bool DeleteValues(string keyPath, string path)
        {
            bool found = false;
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(GetRealProductCurrentUserRegPath(keyPath)))
                foreach (string name in key.GetValueNames())
                    if (string.Equals(name.TrimEnd('\\'), path.TrimEnd('\\'), StringComparison.CurrentCultureIgnoreCase))
                    {
                        key.DeleteValue(name);
                        found = true;
                    }
            return found;
        }

        private void SetKeyValue(string keyPath, string name, string value)
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(GetRealProductCurrentUserRegPath(keyPath)))
                key.SetValue(name, value);
        }

        public void Backup_DelExcludeRule(string path)
        {
            DeleteValues(UserKey("\\BackupExcluRule"), path);
            DeleteValues(UserKey("\\BackupSetting\\BackupExcluRule"), path);
        }

        /// <summary>A backup item: in BS\BackupRule, which the sync program loads, and as a type "0" rule in USR\BackupRule.</summary>
        public void Backup_AddRule(string path)
        {
            SetKeyValue(UserKey("\\BackupSetting\\BackupRule"), path, "0");
            SetKeyValue(UserKey("\\BackupRule"), path, "0");
        }

        /// <summary>A backup item stops being one; anything else (a path under an item) becomes an exclusion, as the sync program stores it.</summary>
        public void Backup_DelRuleOrAddToExcludeRule(string path)
        {
            bool wasRule = DeleteValues(UserKey("\\BackupSetting\\BackupRule"), path);
            wasRule |= DeleteValues(UserKey("\\BackupRule"), path);
            if (wasRule) return;
            SetKeyValue(UserKey("\\BackupSetting\\BackupExcluRule"), path.TrimEnd('\\'), "");
            if (File.Exists(path)) SetKeyValue(UserKey("\\BackupExcluRule"), path, "0");
            else SetKeyValue(UserKey("\\BackupExcluRule"), path.TrimEnd('\\') + "\\", "1");
        }

        /// <summary>Items the sync program backs up on its next tick (USR\BackupNow, BS\HasBackupNowItem).</summary>
        public void Backup_BackupNow(string[] paths)
        {
            foreach (string path in paths) SetKeyValue(UserKey("\\BackupNow"), path, "");
            SetSetting("HasBackupNowItem", "1");
        }

        public bool Backup_DBNeedReload
        {
            get { return GetSetting("DBNeedReload") == "1"; }
            set { SetSetting("DBNeedReload", value ? "1" : "0"); }
        }

        public bool Backup_Enable
        {
            get { return GetSetting("BackupEnable") == "1"; }
            set { SetSetting("BackupEnable", value ? "1" : "0"); }
        }

        /// <summary>The names of the items last set for backup, for the panel's bubble.</summary>
        public string Backup_PopSetBackupItem
        {
            get { return GetSetting("PopSetBackupItem"); }
            set { SetSetting("PopSetBackupItem", value); }
        }

        /// <summary>Whether the first-run wizard name ("Backup", "MySyncFolder") has run: USR\&lt;section&gt; value &lt;name&gt;WizardHadRun = "1".</summary>
        public bool CheckFunctionWizardHadRun(string section, string name, string defaultValue)
        {
            string value = GetUserValue("\\" + UserID() + "\\" + section, name + "WizardHadRun");
            return (value == "" ? defaultValue : value) == "1";
        }

        /// <summary>The sync folder the user chose (BS\MySyncFolderPath), "" when none.</summary>
        public string MySyncFolderState_MySyncFolderPath { get { return GetSetting("MySyncFolderPath"); } }

        private static string WebStoragePath()
        {
            return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).Substring(0, 1) + ":\\Briveria WebStorage";
        }

        /// <summary>The sync folder as the sync program takes it: the one chosen, else &lt;drive&gt;:\...\&lt;user&gt;\MySyncFolder.</summary>
        public string SyncFolderPath
        {
            get
            {
                string chosen = MySyncFolderState_MySyncFolderPath;
                if (chosen.EndsWith("\\")) chosen = chosen.Substring(0, chosen.Length - 1);
                return chosen != "" ? chosen : WebStoragePath() + "\\" + UserID() + "\\MySyncFolder";
            }
        }

        public bool Collaboration_IsUnderCollaboratino(string path)
        {
            string folder = GetSetting("MyCollaborationPath");
            return IsUnder(path, folder != "" ? folder : WebStoragePath() + "\\" + UserID() + "\\CollaborationFolder");
        }

        /// <summary>A new subfolder of folder named after the time; returned without a trailing "\".</summary>
        public string CreateSubUploadFolderInTimeFormat(string folder)
        {
            string path = folder.TrimEnd('\\') + "\\" + DateTime.Now.ToString("yyyyMMdd_HHmmss");
            string unique = path;
            for (int n = 1; Directory.Exists(unique) || File.Exists(unique); n++) unique = path + "_" + n;
            Directory.CreateDirectory(unique);
            return unique;
        }

        /// <summary>Copies the folder source with all it holds to target; the items that fail are listed.</summary>
        public VBNetXcopyReturn VBNetXcopy(string source, string target, bool overwrite)
        {
            VBNetXcopyReturn result = new VBNetXcopyReturn();
            Xcopy(source, target, overwrite, result);
            result.CopyOK = result.ErrorMsg.Count == 0;
            return result;
        }

        private static void Xcopy(string source, string target, bool overwrite, VBNetXcopyReturn result)
        {
            try
            {
                Directory.CreateDirectory(target);
                foreach (string file in Directory.GetFiles(source))
                {
                    try { File.Copy(file, target + "\\" + Path.GetFileName(file), overwrite); }
                    catch (Exception ex) { result.ErrorMsg.Add(file + ": " + ex.Message); }
                }
                foreach (string dir in Directory.GetDirectories(source))
                    Xcopy(dir, target + "\\" + Path.GetFileName(dir), overwrite, result);
            }
            catch (Exception ex) { result.ErrorMsg.Add(source + ": " + ex.Message); }
        }

        /// <summary>Queues path for the packer under the task taskID (USR\BigPacker\Inbox\&lt;taskID&gt;).</summary>
        public void BigPacker_SendToPigpacker(string taskID, string path)
        {
            SetKeyValue(UserKey("\\BigPacker\\Inbox\\" + taskID), path, "");
        }

        /// <summary>Marks the item as waiting ("0") in its mirror file's PRESENTATION, which the overlay icons show, unless it has a state.</summary>
        public void MirrorFileOP_AddFolderOverlayIcon(string path)
        {
            string file = MirrorFile(path);
            if (!File.Exists(file)) return;
            IniFile ini = new IniFile(file);
            string name = Backup_FixRealPathToIniPath(GetNameFromPath(path));
            if (ini.IniReadValue("PRESENTATION", name) == "") ini.IniWriteValue("PRESENTATION", name, "0");
        }

        public void MirrorFileOP_ClearFolderOverlayIcon(string path)
        {
            string file = MirrorFile(path);
            if (File.Exists(file)) new IniFile(file).IniWriteValue("PRESENTATION", Backup_FixRealPathToIniPath(GetNameFromPath(path)), null);
        }

        /// <summary>Clears the overlay state of the path (unless subItemsOnly) and of everything under it in the mirror files.</summary>
        public void Backup_ClearAllSubOIconAWO(string path, bool subItemsOnly)
        {
            if (!subItemsOnly) MirrorFileOP_ClearFolderOverlayIcon(path);
            string mirror = Backup_GetRealAWOPath(path.TrimEnd('\\'), false);
            if (!Directory.Exists(mirror)) return;
            foreach (string file in Directory.GetFiles(mirror, "*_-10000_info.eeesync", SearchOption.AllDirectories))
            {
                IniFile ini = new IniFile(file);
                foreach (string key in ini.IniGetKeys("PRESENTATION")) ini.IniWriteValue("PRESENTATION", key, null);
            }
        }

        [DllImport("shell32.dll", CharSet = CharSet.Unicode)]
        private static extern void SHChangeNotify(int eventId, uint flags, string item1, IntPtr item2);

        /// <summary>
        /// Tells the file manager to redraw path (all, with ""); with resetBackup the sync program
        /// is also told to read the backup items again.
        /// </summary>
        public void Backup_ReflashExplorer(string path, bool resetBackup)
        {
            if (resetBackup) Backup_DBNeedReload = true;
            try
            {
                if (path == "") SHChangeNotify(0x08000000, 0, null, IntPtr.Zero);
                else SHChangeNotify(0x00001000, 5, path, IntPtr.Zero);
            }
            catch { }
        }

        /// <summary>The computer's name in the backup area: BS\ComputerNickname, else the machine name.</summary>
        public string PC_Name
        {
            get
            {
                string name = GetSetting("ComputerNickname");
                return name != "" ? name : Environment.MachineName;
            }
        }

        /// <summary>The service's backup area, under which each computer has its folder.</summary>
        public string Backup_RootFolderID { get { return "-3"; } }

        public void EnableBackupFolder(string folderID, string name)
        {
            SetSetting("PCFolderID", folderID);
            SetSetting("BackupFolderName", name);
        }

        public void DisableBackupFolder()
        {
            SetSetting("PCFolderID", "-10000");
        }
    }
}
