/*
 * Builds a list of ready, fixed local drives and leaves out any drive that sits on an external or
 * USB disk or whose volume label contains a set text. It also gets a folder's total size and turns
 * a byte count into readable text. GetDrives calls IsProjectOnExternalDisk once per drive, and
 * that call walks WMI from physical disks to their partitions to their logical disks to find the
 * disk behind a drive letter. GetSize asks the COM Scripting.FileSystemObject for a folder's size,
 * and CountSize formats bytes with 1024-based units. The class keeps no shared state.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Reflection;
using System.Management;
using System.IO;
namespace SelriNex.Utility
{
    public static class Drives
    {
        /// <summary>
        /// Any exception raised while checking a drive, such as a WMI failure or a label read
        /// error, drops that drive without notice. The result can be empty but is never null.
        /// </summary>
        public static List<DriveInfo> GetDrives()
        {
            DriveInfo[] allDrives = DriveInfo.GetDrives();
            List<DriveInfo> driveInfo = new List<DriveInfo>();
            foreach (DriveInfo d in allDrives)
            {
                try
                {
                    // The && stops at IsReady, so the later checks, including the VolumeLabel
                    // read, only run on drives that are ready.
                    if (d.IsReady == true && d.DriveType == DriveType.Fixed)
                    {
                        // Each call runs a full WMI walk over every disk, so the cost grows with
                        // the number of drives times the number of disks.
                        if (!IsProjectOnExternalDisk(d.Name))
                        {
                            if (!d.VolumeLabel.Contains("HomeCloud Drive"))
                            {
                                driveInfo.Add(d);
                            }
                        }
                    }
                }
                catch (Exception) { }
            }
            return driveInfo;
        }

        /// <summary>
        /// Expects a root path such as "E:\"; the trailing backslash is cut to give "E:", the form
        /// WMI uses for Win32_LogicalDisk.DeviceID. Returns true when the disk holding that letter
        /// has a MediaType containing "external" or an InterfaceType containing "usb", compared
        /// without case. For example, a USB disk whose partition maps to E: makes "E:\" return
        /// true.
        /// </summary>
        public static bool IsProjectOnExternalDisk(string driveLetter)
        {
            bool isOnExternalDisk = false;
            driveLetter = driveLetter.TrimEnd('\\');

            foreach (ManagementObject drive in
                     new ManagementObjectSearcher(
                         "select DeviceID, MediaType,InterfaceType from Win32_DiskDrive").Get())
            {
                // Doubled braces stay literal in string.Format, so the WQL associators query gets
                // its {Class.DeviceID='...'} form.
                var partitions = new ManagementObjectSearcher(
                    string.Format("associators of {{Win32_DiskDrive.DeviceID='{0}'}} where AssocClass = Win32_DiskDriveToDiskPartition", drive["DeviceID"])).Get();
                foreach (ManagementObject partition in partitions)
                {
                    if (partition != null)
                    {
                        var logicalDisks = new ManagementObjectSearcher(
                            string.Format("associators of {{Win32_DiskPartition.DeviceID='{0}'}} where AssocClass= Win32_LogicalDiskToPartition", partition["DeviceID"])).Get();
                        foreach (ManagementObject logicalDisk in logicalDisks)
                        {
                            if (logicalDisk != null)
                            {
                                // Looks the logical disk up again by Name and reads only its first
                                // result through MoveNext and Current.
                                var logical = new ManagementObjectSearcher(
                                    string.Format("select DeviceID from Win32_LogicalDisk where Name='{0}'", logicalDisk["Name"])).Get().GetEnumerator();
                                logical.MoveNext();
                                var driveInfo = (ManagementObject)logical.Current;

                                if (driveLetter.ToLowerInvariant().Equals(driveInfo["DeviceID"].ToString().ToLowerInvariant()) &&
                                        (drive["MediaType"].ToString().ToLowerInvariant().Contains("external") || drive["InterfaceType"].ToString().ToLowerInvariant().Contains("usb")))
                                {
                                    isOnExternalDisk = true;
                                    // The break only leaves the logical-disk loop; the outer loops
                                    // keep running, but the flag is never reset, so the result
                                    // stays true.
                                    break;
                                }
                            }
                        }
                    }
                }
            }

            return isOnExternalDisk;
        }

        /// <summary>
        /// Resolves the path through DirectoryInfo, so a relative path is taken against the current
        /// directory. It then calls GetFolder and reads Size through late-bound COM reflection.
        /// Errors from COM or a missing folder are not caught and reach the caller.
        /// </summary>
        public static long GetSize(string Path)
        {
            DirectoryInfo dir = new DirectoryInfo(Path);
            Type type = Type.GetTypeFromProgID("Scripting.FileSystemObject");
            object fileSystem = Activator.CreateInstance(type);
            object sizeObject = type.InvokeMember("GetFolder", BindingFlags.InvokeMethod,
                                                    null, fileSystem, new object[] { dir.FullName });
            long size = Convert.ToInt64(type.InvokeMember("Size",
                    BindingFlags.GetProperty, null, sizeObject, null), System.Globalization.CultureInfo.CurrentCulture);
            Marshal.ReleaseComObject(fileSystem);
            return size;
        }
        /// <summary>
        /// Picks the largest unit the size reaches (1024^3 for GB, 1024^2 for MB, 1024 for KB) and
        /// prints one decimal place in the current culture. For example, 1572864 gives "1.5 MB",
        /// and 500 gives "500.0 Bytes"; a negative size stays in Bytes.
        /// </summary>
        public static string CountSize(double size)
        {
            string suffix = "Bytes";
            double suffixSize = size;

            // Making sure MB is always @ 1048576
            // GigaBytes
            if (size >= 1.073741824e+009)
            {
                suffixSize = size / 1.073741824e+009;
                suffix = "GB";
            }
            // Megabytes
            else if (size >= 1048576)
            {
                suffixSize = size / 1048576;
                suffix = "MB";
            }
            // Kilobytes
            else if (size >= 1024)
            {
                suffixSize = size / 1024;
                suffix = "KB";
            }


            return suffixSize.ToString("F1") + " " + suffix;
        }
    }
}
