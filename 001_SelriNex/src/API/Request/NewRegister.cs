/*
 * Builds the newregister XML request and gathers machine facts it can carry. NewRegister takes
 * user details and a ClientProfile; ToString writes a fixed sequence of top-level elements, a
 * nested provision block filled from the profile, and three flag elements, while ToString2 writes
 * the same with hashpwd empty. Provision supplies the client type and version strings and can read
 * hardware details through WMI and the network interface list, querying afresh on every access.
 * Both renderers update the Time field before writing.
 */
using SelriNex.Data;
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Threading;
using System.Xml;
using System.IO;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Windows.Forms;
using System.Management;

namespace SelriNex.API.Request
{
    public class NewRegister
    {
        /// <summary>
        /// Source of the machineid, uuid, mac, manufacturer and productname elements; it must be
        /// non-null before ToString or ToString2 runs, or a NullReferenceException is thrown
        /// partway through the document.
        /// </summary>
        public ClientProfile cp;
        public string Time;
        public string asusid;
        public string email;
        public string hashpwd;
        public string isnewssubscribed;
        /// <summary>
        /// The constructor overwrites only ignorehardwaredata, so service, istrustedemail,
        /// isimmediatemode and asusregistertype keep their "1" defaults unless changed on the
        /// instance afterwards.
        /// </summary>
        public string ignorehardwaredata = "0";
        public string service = "1";
        public string istrustedemail = "1";
        public string isimmediatemode = "1";
        public string asusregistertype = "1";

        /// <summary>
        /// Creates a new Provision on every read; each document reads it twice, for clienttype and
        /// clientversion. Provision holds no state, so the instances are interchangeable.
        /// </summary>
        public Provision Prov
        {
            get { return new Provision(); }
        }
        /// <summary>
        /// Resolved once per type from the culture of the first thread to touch NewRegister, not
        /// per call; a culture of zh-TW is written as zh_TW.
        /// </summary>
        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');

        public NewRegister(string asusid, string hashpwd, string email, string isnewssubscribed , ClientProfile cp, string ignorehardwaredata)
        {
            this.asusid = asusid;
            this.email = email;
            this.hashpwd = hashpwd;
            this.isnewssubscribed = isnewssubscribed;
            this.cp = cp;
            this.ignorehardwaredata = ignorehardwaredata;
        }

        public override string ToString()
        {
            // The tick count is stored before writing, so Time matches the time element of the
            // most recent document produced.
            Time = Environment.TickCount.ToString();
            using (TextWriter writer = new Utf8StringWriter())
            {
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    xml.WriteStartDocument();
                    xml.WriteStartElement("newregister");
                    xml.WriteElementString("ignorehardwaredata", this.ignorehardwaredata);
                    xml.WriteElementString("service", this.service);
                    xml.WriteElementString("language", language);
                    xml.WriteElementString("time", this.Time);
                    xml.WriteElementString("userid", this.asusid);
                    xml.WriteElementString("email", this.email);
                    xml.WriteElementString("hashpwd", this.hashpwd);
                    // provision is opened here and closed by the first of the two WriteEndElement
                    // calls below; moving elements across that call changes which parent they land
                    // in.
                    xml.WriteStartElement("provision");
                    xml.WriteElementString("clienttype", Prov.Clienttype);
                    xml.WriteElementString("machineid", cp.vmachineid);
                    xml.WriteElementString("uuid", cp.vuuid);
                    xml.WriteElementString("mac", cp.vmac);
                    // clientversion comes from the executing assembly's own version, not from the
                    // Clientversion property.
                    xml.WriteElementString("clientversion", Prov.Version);
                    xml.WriteElementString("manufacturer", cp.vmanufacturer);
                    xml.WriteElementString("productname",cp.vproductname );
                    xml.WriteEndElement();
                    xml.WriteElementString("istrustedemail", this.istrustedemail);
                    xml.WriteElementString("isimmediatemode", this.isimmediatemode);
                    xml.WriteElementString("asusregistertype", this.asusregistertype);
                    // Closes newregister; WriteEndDocument then closes anything still open.
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                return writer.ToString();
            }
        }
        public string ToString2()
        {
            Time = Environment.TickCount.ToString();
            using (TextWriter writer = new Utf8StringWriter())
            {
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    xml.WriteStartDocument();
                    xml.WriteStartElement("newregister");
                    xml.WriteElementString("ignorehardwaredata", this.ignorehardwaredata);
                    xml.WriteElementString("service", this.service);
                    xml.WriteElementString("language", language);
                    xml.WriteElementString("time", this.Time);
                    xml.WriteElementString("userid", this.asusid);
                    xml.WriteElementString("email", this.email);
                    // Only hashpwd differs from ToString; every other element, including the
                    // hardware values, is still written.
                    xml.WriteElementString("hashpwd", "");
                    xml.WriteStartElement("provision");
                    xml.WriteElementString("clienttype", Prov.Clienttype);
                    xml.WriteElementString("machineid", cp.vmachineid);
                    xml.WriteElementString("uuid", cp.vuuid);
                    xml.WriteElementString("mac", cp.vmac);
                    xml.WriteElementString("clientversion", Prov.Version);
                    xml.WriteElementString("manufacturer", cp.vmanufacturer);
                    xml.WriteElementString("productname", cp.vproductname);
                    xml.WriteEndElement();
                    xml.WriteElementString("istrustedemail", this.istrustedemail);
                    xml.WriteElementString("isimmediatemode", this.isimmediatemode);
                    xml.WriteElementString("asusregistertype", this.asusregistertype);
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                return writer.ToString();
            }
        }

    }

    /// <summary>
    /// Supplies client identity and hardware facts as strings; every property is computed on each
    /// access, with no caching.
    /// </summary>
    public class Provision
    {
        public string Clienttype
        {
            get
            {
                return "0";
            }
        }

        public string Clientversion
        {
            get { return "BRIVERIAHomeServer, Version=1.0.0.0, Culture=neutral, PublicKeyToken=null".Split('=')[1].Split(',')[0]; }
        }

        public string Version
        {
            get { return Assembly.GetExecutingAssembly().FullName.Split('=')[1].Split(',')[0]; }
        }

        public string Manufacturer
        {
            get
            {
                string Manufacturer = "";
                 // Queries the WMI class Win32_ComputerSystem, so it depends on WMI being
                 // reachable on the host.
                 ManagementClass managementClass = new ManagementClass("Win32_ComputerSystem");
                ManagementObjectCollection managementObjectCollection = managementClass.GetInstances();
                if (managementObjectCollection.Count != 0)
                {
                    // GetInstances is called again for the loop; with several instances, the last
                    // one's value wins. A null Manufacturer property makes ToString throw.
                    foreach (ManagementObject managementObject in managementClass.GetInstances())
                    {
                        Manufacturer = managementObject["Manufacturer"].ToString();
                    }
                }
            
                return Manufacturer;
            }
        }

        public string DeviceName
        {
            get
            {
                string SerialNumber = "";
                // Reads the BIOS serial number, so DeviceName returns a serial, not a host name;
                // it is empty when no BIOS instance is reported.
                ManagementClass managementClass = new ManagementClass("Win32_BIOS");
                ManagementObjectCollection managementObjectCollection = managementClass.GetInstances();
                if (managementObjectCollection.Count != 0)
                {
                    foreach (ManagementObject managementObject in managementClass.GetInstances())
                    {
                        SerialNumber = managementObject["SerialNumber"].ToString();
                    }
                }
              
                return SerialNumber;
            }
        }
        public string Productname
        {
            get
            {
                string Productname = "";
                ManagementClass managementClass = new ManagementClass("Win32_ComputerSystem");
                ManagementObjectCollection managementObjectCollection = managementClass.GetInstances();
                if (managementObjectCollection.Count != 0)
                {
                    foreach (ManagementObject managementObject in managementClass.GetInstances())
                    {
                        // The Model property of Win32_ComputerSystem is what this property reports
                        // as the product name.
                        Productname = managementObject["Model"].ToString();
                    }
                }
  
                return Productname;
            }
        }
        public string Uuid
        {
            get
            {
                string Uuid = "";
                 // Win32_ComputerSystemProduct exposes the SMBIOS UUID, returned in the text form
                 // WMI reports.
                 ManagementClass managementClass = new ManagementClass("Win32_ComputerSystemProduct");
                ManagementObjectCollection managementObjectCollection = managementClass.GetInstances();
                if (managementObjectCollection.Count != 0)
                {
                    foreach (ManagementObject managementObject in managementClass.GetInstances())
                    {
                        Uuid = managementObject["UUID"].ToString();
                    }
                }
                return Uuid;
            }
        }
        public string Machineid
        {
            // A constant string, not read from the machine.
            get { return "DeviceHardwareVersion"; }
        }

        public string Mac
        {
            get
            {
                List<string> MacAddressList = new List<string>();
                NetworkInterface[] networkInterface =
                    NetworkInterface.GetAllNetworkInterfaces();
                foreach (NetworkInterface ni in networkInterface)
                {
                    // Only interfaces typed Ethernet are collected, whatever their operational
                    // state; wireless and loopback adapters are skipped.
                    if (ni.NetworkInterfaceType ==
                        NetworkInterfaceType.Ethernet)
                    {
                        // Order follows GetAllNetworkInterfaces, so which adapter comes first
                        // depends on how the system enumerates them.
                        MacAddressList.Add(ni.GetPhysicalAddress().ToString());
                    }
                }
                // Empty when no Ethernet interface exists; otherwise
                // the first one found, as uppercase hex without separators.
                return MacAddressList.Count != 0 ? MacAddressList[0] : "";
            }
        }
    }

}
