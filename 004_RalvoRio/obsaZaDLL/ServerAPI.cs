using System;
using System.IO;
using System.Net;
using System.Text;
using System.Xml;

namespace obsaZaDLL
{
    /// <summary>
    /// The service as one product's signed-in user reaches it, with the requests the sync program
    /// sends: requesttoken at the service gateway (token, relays, package), then getentryinfo and
    /// initbackup at the info relay. The user signs in on the first call that needs the token.
    /// </summary>
    public class ServerAPI
    {
        public enum FItemType { FItem_File, FItem_Folder, FItem_Unknown }

        public class GetEntryInfoReturn
        {
            public string Status = "";
            public string ID = "";
            public string PID = "";
            public string Display = "";
        }

        private readonly PublicFunction PF;
        private readonly string serviceGatewayURL;
        private string tokenString = "";
        private string scrip = "0";
        private string infoRelayURL = "";
        private string webRelayURL = "";
        private string maxBackupPC = "0";

        private ServerAPI(PublicFunction pf, string serviceGatewayURL)
        {
            PF = pf;
            this.serviceGatewayURL = serviceGatewayURL;
        }

        /// <summary>The service of pf's product; serviceGatewayURL "" = the gateway the product stored. With signInNow the user signs in at once.</summary>
        public static ServerAPI GetServerAPI(PublicFunction pf, bool signInNow, string serviceGatewayURL)
        {
            ServerAPI api = new ServerAPI(pf, serviceGatewayURL);
            if (signInNow) api.RequestToken();
            return api;
        }

        /// <summary>How many computers the user's package may back up.</summary>
        public string Package_maxbackuppc
        {
            get
            {
                if (tokenString == "") RequestToken();
                return maxBackupPC;
            }
        }

        public string WebRelayURL
        {
            get
            {
                if (tokenString == "") RequestToken();
                return webRelayURL;
            }
        }

        /// <summary>The user's token, signing in up to tries times while there is none.</summary>
        public string Token(int tries)
        {
            for (int i = 0; i < tries && tokenString == ""; i++) RequestToken();
            return tokenString;
        }

        /// <summary>
        /// requesttoken as the sync program sends it for a public account: user id and password
        /// hash (the symmetrypwd it adds is made with a key the code doesn't hold).
        /// </summary>
        private void RequestToken()
        {
            string url = (serviceGatewayURL != "" ? serviceGatewayURL : PF.RegkeyServiceGatewayURL).Trim().ToLower();
            if (url == "") return;
            if (url.StartsWith("http://")) url = "https://" + url.Substring(7);
            else if (!url.StartsWith("https://")) url = "https://" + url;

            XmlDocument request = new XmlDocument();
            XmlElement aaa = request.CreateElement("aaa");
            request.AppendChild(aaa);
            Add(aaa, "userid", PF.UserID());
            Add(aaa, "hashpwd", PF.UserPassword().ToLower());
            Add(aaa, "progkey", "");
            Add(aaa, "isswitchassigned", "0");
            Add(aaa, "time", DateTime.Now.ToString());
            XmlElement reply = Post(url + "/member/requesttoken/", request.OuterXml);
            if (reply == null || Text(reply, "status") != "0") return;

            tokenString = Text(reply, "token");
            infoRelayURL = "https://" + Text(reply, "inforelay");
            webRelayURL = "https://" + Text(reply, "webrelay");
            XmlNode package = reply.SelectSingleNode("package");
            if (package != null) maxBackupPC = Text(package, "maxbackuppc");
        }

        /// <summary>The entry id of the given kind (Unknown: a file, else a folder) with its parent in PID.</summary>
        public GetEntryInfoReturn API_GetEntryInfo(string entryID, FItemType type)
        {
            GetEntryInfoReturn info = GetEntryInfo(entryID, type == FItemType.FItem_Folder ? "1" : "0");
            if (type == FItemType.FItem_Unknown && info.Status != "0") info = GetEntryInfo(entryID, "1");
            return info;
        }

        private GetEntryInfoReturn GetEntryInfo(string entryID, string isFolder)
        {
            GetEntryInfoReturn info = new GetEntryInfoReturn();
            if (Token(1) == "") return info;
            XmlElement reply = Post(infoRelayURL + "/fsentry/getentryinfo/", "<getentryinfo><token>" + tokenString + "</token><scrip>" + scrip + "</scrip><entryid>" + entryID + "</entryid><isfolder>" + isFolder + "</isfolder><userid>" + PF.UserID() + "</userid></getentryinfo>");
            if (reply == null) return info;
            info.Status = Text(reply, "status");
            info.ID = Text(reply, "id");
            info.PID = Text(reply, "parent");
            info.Display = Text(reply, "display");
            return info;
        }

        /// <summary>
        /// Creates (or finds) this computer's backup folder as the sync program's initBackupFolder
        /// does; its id, "PCOverLimit" when the package allows no more computers, "" on failure.
        /// </summary>
        public string API_Initbackup(string rootFolderID, string pcName, bool createNew)
        {
            if (Token(1) == "") return "";
            string time = Convert.ToString(Convert.ToUInt32((DateTime.Now - new DateTime(1970, 1, 1)).TotalSeconds));
            XmlElement reply = Post(infoRelayURL + "/folder/initbackup/", "<create><token>" + tokenString + "</token><scrip>" + scrip + "</scrip><userid>" + PF.UserID() + "</userid><isencrypted>0</isencrypted>"
                + "<display>" + Obsaza.Utility.SimpleBase64.Encode(pcName) + "</display><attribute><creationtime>" + time + "</creationtime><lastaccesstime>" + time + "</lastaccesstime><lastwritetime>" + time + "</lastwritetime></attribute>"
                + "<issharing>0</issharing><computerseq>" + Guid.NewGuid().ToString() + "</computerseq><createnew>" + (createNew ? "1" : "0") + "</createnew></create>");
            if (reply == null) return "";
            if (Text(reply, "status") == "241") return "PCOverLimit";
            if (Text(reply, "status") != "0") return "";
            scrip = Text(reply, "scrip");
            return Text(reply, "id");
        }

        private static void Add(XmlElement parent, string name, string text)
        {
            XmlElement e = parent.OwnerDocument.CreateElement(name);
            e.InnerText = text;
            parent.AppendChild(e);
        }

        private static string Text(XmlNode node, string name)
        {
            XmlNode child = node.SelectSingleNode(name);
            return child == null ? "" : child.InnerText;
        }

        /// <summary>POSTs the UTF-8 body and returns the reply's root element, null when there is no answer.</summary>
        private XmlElement Post(string url, string body)
        {
            try
            {
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
                request.Method = "POST";
                byte[] data = new UTF8Encoding().GetBytes(body);
                request.ContentLength = data.Length;
                using (Stream stream = request.GetRequestStream()) stream.Write(data, 0, data.Length);
                using (WebResponse response = request.GetResponse())
                using (StreamReader reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                {
                    XmlDocument doc = new XmlDocument();
                    doc.LoadXml(reader.ReadToEnd());
                    return doc.DocumentElement;
                }
            }
            catch (Exception ex)
            {
                PF.debugLog(PublicFunction.debugType.ErrorMessage, "ServerAPI " + url + ": " + ex.Message);
                return null;
            }
        }
    }
}
