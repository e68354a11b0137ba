/*
 * Reads hardware and operating-system properties through WMI queries and returns them as strings.
 * Most getters go through getWmiValue, which returns the first non-empty value among the matching
 * instances; get_PhysicalMemoryCapacity instead sums a numeric property over all instances.
 * GetPcId builds a fixed-length identifier from the disk or processor getters.
 */
using System.Management;

namespace SelriNex.Utility
{
    public class WmiHandler
    {
        /// <summary>
        /// The WQL is built by concatenation in the default root\cimv2 namespace. Instances are
        /// scanned in order; a null property counts as "", and the loop stops at the first
        /// non-empty value. No instances gives "". There is no try here, so query errors reach the
        /// caller.
        /// </summary>
        private static string getWmiValue(string item, string cate)
        {
            string value = "";

            ManagementObjectSearcher mos = new ManagementObjectSearcher("SELECT " + item + " FROM " + cate);
            foreach (ManagementObject mo in mos.Get())
            {
                value = (mo[item] ?? "").ToString();
                if (value.Length > 0) break;
            }
            mos = null;

            return value;
        }

        /// <summary>
        /// Sums the property over every instance; for example, two modules with Capacity 8589934592
        /// each give "17179869184". No instances gives "0". Any failure, including a null property
        /// or a non-numeric value, returns "unknow" instead of a partial sum.
        /// </summary>
        private static string getWmiValueSum(string item, string cate)
        {
            try
            {
                ManagementObjectSearcher mos = new ManagementObjectSearcher(@"root\CIMV2", "SELECT * FROM " + cate);
                long cap_sum = 0;
                foreach (ManagementObject mo in mos.Get())
                {
                    cap_sum += long.Parse(mo[item].ToString());
                }

                return cap_sum.ToString();
            }
            catch
            {
                return "unknow";
            }
        }

        public static string get_CDROMDriveCaption()
        {
            return getWmiValue("Caption", "Win32_CDROMDrive");
        }

        public static string get_CDROMDriveName()
        {
            return getWmiValue("Name", "Win32_CDROMDrive");
        }

        public static string getPNPDeviceID()
        {
            return getWmiValue("PNPDeviceID", "Win32_DiskDrive");
        }

        public static string getProcessorId()
        {
            return getWmiValue("ProcessorId", "Win32_Processor");
        }

        public static string get_BiosSMBIOSBIOSVersion()
        {
            return getWmiValue("SMBIOSBIOSVersion", "Win32_BIOS");
        }

        public static string get_BiosSerialNumber()
        {
            return getWmiValue("SerialNumber", "Win32_BIOS");
        }

        public static string get_ComputerSystemModel()
        {
            return getWmiValue("Model", "Win32_ComputerSystem");
        }

        public static string get_ComputerSystemTotalPhysicalMemory()
        {
            return getWmiValue("TotalPhysicalMemory", "Win32_ComputerSystem");
        }

        public static string get_ComputerSystemProductIdentifyingNumber()
        {
            return getWmiValue("IdentifyingNumber", "Win32_ComputerSystemProduct");
        }

        public static string get_ComputerSystemProductName()
        {
            return getWmiValue("Name", "Win32_ComputerSystemProduct");
        }

        public static string get_ComputerSystemManufacturer()
        {
            return getWmiValue("Manufacturer", "Win32_ComputerSystem");
        }

        public static string get_ComputerSystemProductUUID()
        {
            return getWmiValue("UUID", "Win32_ComputerSystemProduct");
        }

        public static string get_DiskDriveCaption()
        {
            return getWmiValue("Caption", "Win32_DiskDrive");
        }

        public static string get_DiskDriveModel()
        {
            return getWmiValue("Model", "Win32_DiskDrive");
        }

        public static string get_DiskDriveSize()
        {
            return getWmiValue("Size", "Win32_DiskDrive");
        }

        public static string get_OperatingSystemCaption()
        {
            return getWmiValue("Caption", "Win32_OperatingSystem");
        }

        public static string get_PhysicalMemoryCapacity()
        {
            return getWmiValueSum("Capacity", "Win32_PhysicalMemory");
        }

        public static string get_PhysicalMemoryDeviceLocator()
        {
            return getWmiValue("DeviceLocator", "Win32_PhysicalMemory");
        }

        public static string get_ProcessorName()
        {
            return getWmiValue("Name", "Win32_Processor");
        }

        public static string GetPcId()
        {
            // The disk PNP device ID comes first and the processor ID is the fallback; when both
            // are empty the method returns "".
            string del = getPNPDeviceID();
            if (del.Length == 0) del = getProcessorId();
            if (del.Length == 0)
            {
            }
            else if (del.Length > 16)
            {
                // An ID longer than 16 characters keeps only its last 16; a 20-character ID loses
                // its first 4.
                del = del.Substring(del.Length - 16, 16);
            }
            else
            {
                // A shorter ID is doubled until it has at least 16 characters, then cut to 16:
                // "ABC123" grows to 12 and then 24 characters and becomes "ABC123ABC123ABC1". An
                // ID of exactly 16 skips the loop and is returned unchanged.
                while (del.Length < 16)
                {
                    del += del;
                }
                del = del.Substring(0, 16);
            }

            return del;
        }
    }
}
