/*
 * Customises a folder's icon through a desktop.ini file and the folder's system attribute. It also
 * counts files and bytes under a folder into public static fields that every caller shares and
 * that accumulate across calls.
 */
using System.IO;

namespace Obsaza.Utility
{
    /// <summary>
    /// Folder helpers: the folder icon the file manager shows (desktop.ini and the folder's system
    /// attribute), and file counts and sizes gathered into the static totals.
    /// </summary>
    public static class Folder
    {
        public static string fileList = "";
        public static long sizeInBytes = 0;
        public static long totalCount = 0;

        public static void SetFolderIcon(string folderPath, string iconPath)
        {
            string ini = Path.Combine(folderPath, "desktop.ini");
            // An existing desktop.ini carries the hidden and system attributes set below, and
            // overwriting such a file can be refused, so it is made Normal first.
            if (File.Exists(ini)) File.SetAttributes(ini, FileAttributes.Normal);
            File.WriteAllText(ini, "[.ShellClassInfo]\r\nIconResource=" + iconPath + ",0\r\n");
            File.SetAttributes(ini, FileAttributes.Hidden | FileAttributes.System);
            DirectoryInfo dir = new DirectoryInfo(folderPath);
            // The system attribute on the folder is what makes the file manager read its
            // desktop.ini.
            dir.Attributes |= FileAttributes.System;
        }

        public static void ClearFolderIcon(string folderPath)
        {
            string ini = Path.Combine(folderPath, "desktop.ini");
            if (File.Exists(ini))
            {
                File.SetAttributes(ini, FileAttributes.Normal);
                File.Delete(ini);
            }
            DirectoryInfo dir = new DirectoryInfo(folderPath);
            dir.Attributes &= ~FileAttributes.System;
        }

        /// <summary>
        /// The totals are never reset here: each call adds to what earlier calls gathered and
        /// returns the running count. fileList gets only file names, each followed by CRLF, so the
        /// same name in two subfolders is listed twice.
        /// </summary>
        public static long Count(string folderPath, bool recursive)
        {
            foreach (string file in Directory.GetFiles(folderPath, "*", recursive ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly))
            {
                fileList += Path.GetFileName(file) + "\r\n";
                totalCount++;
            }
            return totalCount;
        }

        /// <summary>
        /// Adds every file's length to the shared sizeInBytes and returns the running total, not
        /// this folder's size alone.
        /// </summary>
        public static long Size(string folderPath, bool recursive)
        {
            foreach (string file in Directory.GetFiles(folderPath, "*", recursive ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly))
                sizeInBytes += new FileInfo(file).Length;
            return sizeInBytes;
        }
    }
}
