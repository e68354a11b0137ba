using System.Collections.Generic;
using System.Net.NetworkInformation;

namespace SelriNex.Utility
{
    public static class NIC
    {
        /// <summary>
        /// The physical addresses of the machine's interfaces, loopback left out, as upper-case
        /// hex without separators (like Provision.Mac).
        /// </summary>
        public static List<string> GETNIC()
        {
            List<string> MacAddressList = new List<string>();
            foreach (NetworkInterface ni in NetworkInterface.GetAllNetworkInterfaces())
            {
                string mac = ni.GetPhysicalAddress().ToString();
                if (ni.NetworkInterfaceType != NetworkInterfaceType.Loopback && mac.Length > 0)
                {
                    MacAddressList.Add(mac);
                }
            }
            return MacAddressList;
        }
    }
}
