using System;
using System.Collections.Generic;
using System.Net.NetworkInformation;
using System.Security.Cryptography;
using System.Text;
using SelriNex.API.Request;
using SelriNex.Utility;

namespace SelriNex.Data
{
    /// <summary>
    /// State shared by HomeCloudAPI, HomeCloudServerAPI, ApiProxy and the request classes: the
    /// caller's input, the service addresses, what the service returns and the tunnel settings.
    /// </summary>
    public class ClientProfile
    {
        #region caller input
        public string asusid = "";
        public string password = "";
        public string sid = "";
        public string progkey = "";
        public string ClientVersion = "";
        public string ServerVersion = new Provision().Version;
        public bool isToolsid = false;
        private bool server = false;

        /// <summary>
        /// A home server's profile: set by its caller, or named by one (HomeCloudServerAPI gives its
        /// profile the home server's name; HomeCloudAPI never does). It keeps its own device id
        /// (nsdid) and reports as a server.
        /// </summary>
        public bool isserver
        {
            get { return server || !string.IsNullOrEmpty(HomeServerName); }
            set { server = value; }
        }

        public string HomeServerName = "";
        public string iceinfo = "";
        public List<string> oUser = new List<string>();
        public string delmember = "";
        public string inviteeuserid = "";
        public string registUserID = "";
        public string registUserPW = "";
        public string registUserEmail = "";
        public bool registUserissEmail = false;
        public bool CanRunLocalDrive = false;
        public string OMNISTOREConfigFile = "";
        #endregion

        #region service addresses
        /// <summary>
        /// Each base address ("scheme://host[:port]", no trailing slash) is read from the value of
        /// the same name under the library's registry key; servicegw from "Area", where SendLog
        /// keeps it. A missing value gives "".
        /// </summary>
        public string serviceportal = RegistryKeys.GetRegistryKey("serviceportal") ?? "";
        public string serviceportalnotssl = RegistryKeys.GetRegistryKey("serviceportalnotssl") ?? "";
        public string aaespweb = RegistryKeys.GetRegistryKey("aaespweb") ?? "";
        public string omniutilsurl = RegistryKeys.GetRegistryKey("omniutilsurl") ?? "";
        public string localgetway = RegistryKeys.GetRegistryKey("localgetway") ?? "";
        public string servicegw = RegistryKeys.GetRegistryKey("Area") ?? "";
        public string PWSgw = "";
        public string authorization = "";
        public string cookie = "";
        public string AAEcookie = "";
        #endregion

        #region returned by the service
        public string errStateCode = "";
        public string posterror = "";
        public string cusid = "";
        public string userticket = "";
        public string deviceticket = "";
        public string deviceticketexpiretime = "";
        public string NewGetdeviceid = "";
        public string NewGetdeviceidClient = "";
        public string NewGetdeviceidHost = "";
        public string deviceid = "";
        public string deviceidMD5 = "";
        public string devicemanagerhost = "";
        public string devicename = "";
        public string accesscode = "";
        public string attachableareaid = "";
        public string attachableareastate = "";
        public string endtime = "";
        public string isexpire = "";
        public string token = "";
        public string devicestatus = "";
        public string isHostStatus = "";
        public string devicedesctype = "";
        public bool isHostExist = false;
        public string devicenat = "";
        public string HCMAC = "";
        public string xnsdid = "";
        public List<string> sendQ = new List<string>();
        public List<string> AAE_relayinfo = new List<string>();
        public List<string> AAE_stuninfo = new List<string>();
        public List<string> AAE_turninfo = new List<string>();
        public List<string> Members = new List<string>();
        public List<string> usedspace = new List<string>();
        /// <summary>
        /// attachableareaid to accesscode.
        /// </summary>
        public Dictionary<string, string> laas = new Dictionary<string, string>();
        #endregion

        #region flags and counters
        public bool isloginfinish = false;
        public bool isStateTwo = false;
        public bool isStateZone = false;
        public bool issdkinit = false;
        public bool issdkinitfinish = false;
        public int logintotaltime = 0;
        /// <summary>
        /// Seconds between keepalives of the home server.
        /// </summary>
        public int keepaliveSecond = 30;
        #endregion

        #region set by the tunnel SDK (natsdkclient)
        public string publicip = "";
        public int nattype = 0;
        public string macaddr = "";
        #endregion

        #region computed
        public string MD5Pwd
        {
            get { return string.IsNullOrEmpty(password) ? "" : hashstring(password).ToLower(); }
        }

        public string MD5MAC
        {
            get { return string.IsNullOrEmpty(HCMAC) ? "" : hashstring(HCMAC).ToLower(); }
        }

        /// <summary>
        /// The hash of the machine's second interface, "" when it has only one.
        /// </summary>
        public string MD5MAC2
        {
            get
            {
                List<string> nics = NIC.GETNIC();
                return nics.Count < 2 ? "" : hashstring(nics[1]).ToLower();
            }
        }

        private string setdeviceid = null;

        /// <summary>
        /// The id this device signs in with: the one kept in the registry (xnsdid for the tool,
        /// nsdid for the server, cnsdid for the client) once login has stored it, otherwise a new
        /// one made from the interface address and a fresh GUID, the same for the life of this
        /// profile.
        /// </summary>
        public string NewSetdeviceid
        {
            get
            {
                string kept = RegistryKeys.GetRegistryKey(isToolsid ? "xnsdid" : (isserver ? "nsdid" : "cnsdid"));
                if (!string.IsNullOrEmpty(kept))
                {
                    return kept;
                }
                if (setdeviceid == null)
                {
                    setdeviceid = hashstring(HCMAC + Guid.NewGuid().ToString()).ToLower();
                }
                return setdeviceid;
            }
        }

        /// <summary>
        /// The description of the interface whose address is HCMAC, in lower case; the host side
        /// looks for "realtek" or "intel" in it. The setting of the same name, when there is one,
        /// names the adapter instead (e.g. a wake-capable one the system doesn't describe).
        /// </summary>
        public string devicedesc
        {
            get
            {
                string setting = RegistryKeys.GetRegistryKey("devicedesc");
                if (!string.IsNullOrEmpty(setting))
                {
                    return setting.ToLower();
                }
                foreach (NetworkInterface ni in NetworkInterface.GetAllNetworkInterfaces())
                {
                    if (ni.GetPhysicalAddress().ToString() == HCMAC)
                    {
                        return ni.Description.ToLower();
                    }
                }
                return "";
            }
        }

        private string[] hardware = null;

        /// <summary>
        /// The values Provision reads, once per profile. A value Provision cannot read (no
        /// instance, no Ethernet interface, no WMI) is "".
        /// </summary>
        private string provision(int index)
        {
            if (hardware == null)
            {
                Provision prov = new Provision();
                Func<string>[] readers = { () => prov.Manufacturer, () => prov.Productname, () => prov.Machineid, () => prov.Uuid, () => prov.Mac };
                string[] values = new string[readers.Length];
                for (int i = 0; i < readers.Length; i++)
                {
                    try
                    {
                        values[i] = readers[i]();
                    }
                    catch (Exception)
                    {
                        values[i] = "";
                    }
                }
                hardware = values;
            }
            return hardware[index];
        }

        public string vmanufacturer { get { return provision(0); } }
        public string vproductname { get { return provision(1); } }
        public string vmachineid { get { return provision(2); } }
        public string vuuid { get { return provision(3); } }
        public string vmac { get { return provision(4); } }

        private CfgClientInit cfgClientInit = new CfgClientInit();

        private string ports = null;

        /// <summary>
        /// The tunnel's ports, "local,remote;" each: those the caller sets, else those of
        /// CfgClientInit, e.g. "50101,50443;". HomeCloudAPI takes the home server's gateway from the
        /// entry whose remote port is 50443 (https), 80 or 8080 (http).
        /// </summary>
        public string asusnatnlPorts
        {
            get
            {
                if (ports != null)
                {
                    return ports;
                }
                string defaults = "";
                for (int i = 0; i < cfgClientInit.SRV_PORT_CNT; i++)
                {
                    defaults += cfgClientInit.LOCAL_PORT[i] + "," + cfgClientInit.REMOTE_PORT[i] + ";";
                }
                return defaults;
            }
            set { ports = value; }
        }

        /// <summary>
        /// "name;value" settings of the client's tunnel SDK: its device id, the host it calls and
        /// the relay, STUN and TURN servers login returned.
        /// </summary>
        public List<string> asusnatnlConfig
        {
            get
            {
                List<string> settings = natnlServers(NewGetdeviceidClient);
                settings.Add("dest-device-id;" + NewGetdeviceidHost);
                return settings;
            }
        }

        /// <summary>
        /// "name;value" settings of the server's tunnel helper, written to UAS.cfg: its device id,
        /// the servers login returned and the remote ports of asusnatnlPorts it serves.
        /// </summary>
        public List<string> asusnatnlServerConfig
        {
            get
            {
                List<string> settings = natnlServers(NewGetdeviceid);
                foreach (string port in asusnatnlPorts.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    settings.Add("srv-port;" + port.Split(',')[1]);
                }
                return settings;
            }
        }

        private List<string> natnlServers(string deviceid)
        {
            List<string> settings = new List<string>();
            settings.Add("device-id;" + deviceid);
            AAE_relayinfo.ForEach(s => settings.Add("sip-srv;" + s.Trim()));
            AAE_stuninfo.ForEach(s => settings.Add("stun-srv;" + s.Trim()));
            AAE_turninfo.ForEach(s => settings.Add("turn-srv;" + s.Trim()));
            return settings;
        }
        #endregion

        /// <summary>
        /// MD5 of the UTF-8 text as upper-case hex.
        /// </summary>
        public string hashstring(string text)
        {
            using (MD5 md5 = MD5.Create())
            {
                StringBuilder hex = new StringBuilder();
                foreach (byte b in md5.ComputeHash(Encoding.UTF8.GetBytes(text)))
                {
                    hex.Append(b.ToString("X2"));
                }
                return hex.ToString();
            }
        }

        private const string des3Key = "DES3_KEY_PLACE_24_BYTES_";

        /// <summary>
        /// 3DES (ECB, PKCS7) of the UTF-8 text under des3Key, as Base64.
        /// </summary>
        public string des3(string text)
        {
            using (TripleDES des = TripleDES.Create())
            {
                des.Key = Encoding.UTF8.GetBytes(des3Key);
                des.Mode = CipherMode.ECB;
                des.Padding = PaddingMode.PKCS7;
                byte[] data = Encoding.UTF8.GetBytes(text);
                return Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(data, 0, data.Length));
            }
        }
    }
}
