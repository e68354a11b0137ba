/*
 * Authenticates a desktop client against a remote storage service and carries out its HTTP
 * exchanges, keeping session state in the public fields of one AAA instance. requestServiceGateway
 * finds the gateway base URL from private settings, the current-user registry or a portal request.
 * requestToken then sends credentials, including a password encrypted with a key chosen through
 * GetSID, and on status 0 stores the token, relay URLs and package limits, and copies the gateway
 * and relays into the shared ServerURL object. Every network call goes through postData, which
 * applies proxy and upload-pacing settings from the registry, attaches a cookie of machine
 * details, and turns any failure into a bare 999 status element. Some server statuses clear stored
 * credentials in the registry and then call Application.Exit.
 */
using System;
using System.Text;
using System.Text.RegularExpressions;
using System.IO;
using System.Net;
using System.Windows.Forms;
using System.Security;
using System.Security.Cryptography;
using System.Xml;
using System.Web;
using Microsoft.Win32;
using System.Management;
using log4net;

namespace RalvoRio.Lorravel
{
    /// <summary>
    /// Holds one login session: the credential, proxy, URL and status fields below are read and
    /// written by the request methods, so one instance should be used for the whole login sequence
    /// rather than shared between unrelated users.
    /// </summary>
    class AAA
    {
        /// <summary>
        /// Logger used by debugLog; it is assigned at the end of the constructor, so any registry
        /// error logged before that point is dropped by debugLog's catch-all.
        /// </summary>
        public ILog log_AS;
        FileInfo fnormal;
        public ServerURL SURL1;
        public LastCommandOP inlastCommand;
        public static ILog log;

        #region "ProductFullName"
        /// <summary>
        /// Returns strProductFullName, or a fixed default name when that field is still the empty
        /// string it starts with.
        /// </summary>
        string ProductFullName()
        {
            if (strProductFullName == "")
            {
                return "WebStorage";
            }
            else
            {
                return strProductFullName;
            }
        }
        #endregion
        #region "reg_program_name"        
        /// <summary>
        /// Rewrites a current-user registry path so that it points under a per-product subkey when
        /// strProductName is set; with an empty strProductName the path is returned unchanged.
        /// </summary>
        string GetRealProductCurrentUserRegPath(string RegPath)
        {
            string RealRegPath = RegPath;
            string temp_reg_prefix = @"software\obsaza\omnistore";
            if (strProductName != "")
            {
                // The test runs on the lowercased path, so a path that already contains the prefix
                // followed by the product subkey is kept as given, in its original case.
                if (RegPath.ToLower().IndexOf(temp_reg_prefix + @"\" + strProductName) >= 0)
                {
                    RealRegPath = RegPath;
                }
                else if (RegPath.ToLower().IndexOf(temp_reg_prefix + @"\lorravel") >= 0)
                {
                    // Swaps the default subkey after the prefix for the product name; with
                    // strProductName "abc", prefix\lorravel becomes prefix\abc, and the result is
                    // all lowercase.
                    RealRegPath = RegPath.ToLower().Replace(temp_reg_prefix + @"\lorravel", temp_reg_prefix + @"\" + strProductName);
                }
                else
                {
                    // Any other path containing the prefix gets the product name inserted right
                    // after it, so prefix\foo becomes prefix\abc\foo; a path without the prefix
                    // comes back lowercased but otherwise unchanged.
                    RealRegPath = RegPath.ToLower().Replace(temp_reg_prefix, temp_reg_prefix + @"\" + strProductName);
                }
            }
            return RealRegPath;
        }
        #endregion

        enum LOGCONFIG
        {
            normal = 0,
            backup,
            sync
        };
        static string logpath = "";

        LOGCONFIG config = LOGCONFIG.normal;

        /// <summary>
        /// isPrivate and HomeCloud_isHomeCloud pick which request shapes and endpoints
        /// requestServiceGateway and requestToken use; they are plain public flags and must be set
        /// before those methods run.
        /// </summary>
        public bool isPrivate = false;
        public bool HomeCloud_isHomeCloud = false;
        public string HomeCloud_accesscode = "";
        public string HomeCloud_SSL_Port = "";

        public string PrivateDomain = "";
        public string PrivateAuthdomain = "";
        public string PrivateBrand = "";
        public string PrivateSGURL = "";
        public string PrivateSGAreaName = "";

        /// <summary>
        /// When true, requestToken sends no request and parses PrivateOpenIDRequestTokenReturn as
        /// if it were the server's reply, so that field must already hold the response XML.
        /// </summary>
        public bool PrivateOpenIDLogin = false;
        public string PrivateOpenIDRequestTokenReturn = "";


        public string versionString = "";
        public string inserviceGatewayURL = "";
        public string servicePortalURL = "";
        public string fileRelayURL = "";
        public string userID = "";
        public string userPassword = "";
        public string userLanguage = "";
        public string encryptedAPI = "";

        /// <summary>
        /// tokenString is filled from a successful requestToken reply and emptied on any exception
        /// there; lastTokenString, when not empty, is sent back as the token element of the next
        /// request.
        /// </summary>
        public string tokenString = "";
        public string lastTokenString = "";
        public string etagString = "";

        public string packageDisplay = "";
        public string maxfilesize = "";

        public string proxyIP = "";
        public string proxyPort = "";
        public string proxyID = "";
        public string proxyPassword = "";
        public string proxyDomain = "";
        /// <summary>
        /// Reloaded from the UseProxy registry value on every postData call: "Y" selects the custom
        /// proxy, "A" the system Internet Settings proxy, and anything else no proxy.
        /// </summary>
        public string enableProxy = "0";

        public string sequenceID = "10001";
        /// <summary>
        /// Signing key for makeAuthorizeString and the progkey element of requests; GetSID
        /// overwrites it each time it runs.
        /// </summary>
        public string stringProgKey = "";
        public string maxBackupPC = "0";

        public string eth0MACAddress = "";
        public string stringUUID = "";
        public string stringManufacturer = "";
        public string stringProductName = "";
        public string stringSystemSerialNumber = "";
        public string strOS = "";

        /// <summary>
        /// Status codes are kept as strings: "0" success, "2" missing or rejected credentials,
        /// "999" no gateway found, "-999" an exception during a request; lastError mirrors status
        /// in every shown path.
        /// </summary>
        public string status = "0";
        public string lastError = "";

        /// <summary>
        /// Set from the DebugShowAll registry value; when true requestToken also logs the full
        /// Authorization header.
        /// </summary>
        private bool ShowAllLog = false;
        public string reg_prefix = @"Software\";
        public string strWorkID = "";
        public string strProductFullName = "";

        public string strPanelAPFileName = "";
        public string strProductName = "";
        bool PassLog4Net = false;
        /// <summary>
        /// Reads the version and debug flags from the product's base registry key; a missing key or
        /// value is swallowed by the outer catch, leaving the field defaults in place.
        /// </summary>
        public AAA(ref ILog inlog, ref ServerURL inSURL)
        {
            this.SURL1 = inSURL;
            try
            {
                RegistryKey Regkey1;
                // Reg_GetCurrentUser uses CreateSubKey, so this call creates the key when it does
                // not yet exist instead of failing.
                Regkey1 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"));
                versionString = (string)Regkey1.GetValue("Version");
                try
                {
                    // Any value other than the string "1", including a missing value, leaves
                    // ShowAllLog false.
                    if ((string)Regkey1.GetValue("DebugShowAll") == "1")
                    {
                        ShowAllLog = true;
                    }
                }
                catch (Exception er)
                {
                    ShowAllLog = false;
                }
                try
                {
                    // PassLog4Net is set false when the value is "1" and set true only when
                    // reading the value throws; otherwise it keeps its initial false.
                    if ((string)Regkey1.GetValue("NotPasslog4net", "")=="1")
                    {
                        PassLog4Net = false;
                    }
                }
                catch (Exception er)
                {
                    PassLog4Net = true;
                }
                Regkey1.Close();
                Regkey1 = null;
            }
            catch
            {
            }
            // inlastCommand is not set here; postData dereferences it, so while it is null every
            // request falls into postData's generic catch and returns the 999 status element.
            log_AS = inlog;
        }

        #region "debugLog"
        /// <summary>
        /// Routes messages to log_AS by type: only the exact strings "ERROR" and "INFO" select
        /// Error and Info; any other type, such as "Error", is logged at Info level with the type
        /// text prepended.
        /// </summary>
        private void debugLog(string type, string strLog)
        {
            try
            {
                // A null message is logged as empty; any exception from the logger, including a
                // null log_AS, is swallowed so logging can never break a request.
                if (strLog ==null) strLog = "";
                switch (type)
                {
                    case "ERROR":
                        log_AS.Error(strLog);
                        break;       
                    case "INFO":
                        log_AS.Info(strLog);
                        break;
                    default:
                        log_AS.Info(type + " " + strLog);
                        break;
                }
            }
            catch
            {

            }
        }
        #endregion

        #region "requestServiceGateway"
        /// <summary>
        /// Sets serviceGatewayURL by priority: an explicit PrivateSGURL in private or home mode,
        /// then the serviceGatewayURL registry value, then a request to the service portal; on
        /// failure it sets status and lastError instead of throwing.
        /// </summary>
        public void requestServiceGateway()
        {
            if ((isPrivate || HomeCloud_isHomeCloud) && PrivateSGURL.Trim().Length > 0)
            {
                PrivateSGURL = PrivateSGURL.ToLower();
                if (PrivateSGURL.StartsWith("http://"))
                {
                    this.serviceGatewayURL = PrivateSGURL.Replace("http://", "https://");
                }
                else if (PrivateSGURL.StartsWith("https://"))
                {
                    this.serviceGatewayURL = PrivateSGURL;
                }
                else
                {
                    this.serviceGatewayURL = "https://" + PrivateSGURL;
                }
            }
            else
            {
                // Stays empty if the registry key cannot be opened or the value is missing, which
                // sends control on to the portal request below.
                string stringservicegateway = "";
                try
                {
                    RegistryKey Regkey;
                    Regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"));
                    stringservicegateway = Regkey.GetValue("serviceGatewayURL", "").ToString();
                    Regkey = null;
                    stringservicegateway = stringservicegateway.ToLower();
                }
                catch
                {
                }
                // This branch and the next do the same https normalisation, so a stored registry
                // value is used in every mode once it is not empty.
                if ((isPrivate || HomeCloud_isHomeCloud) && stringservicegateway.Trim().Length > 0)
                {
                    stringservicegateway = stringservicegateway.ToLower();
                    if (stringservicegateway.StartsWith("http://"))
                    {
                        this.serviceGatewayURL = stringservicegateway.Replace("http://", "https://");
                    }
                    else if (stringservicegateway.StartsWith("https://"))
                    {
                        this.serviceGatewayURL = stringservicegateway;
                    }
                    else
                    {
                        this.serviceGatewayURL = "https://" + stringservicegateway;
                    }
                }
                else if (!string.IsNullOrEmpty(stringservicegateway))
                {
                    stringservicegateway = stringservicegateway.ToLower();
                    if (stringservicegateway.StartsWith("http://"))
                    {
                        this.serviceGatewayURL = stringservicegateway.Replace("http://", "https://");
                    }
                    else if (stringservicegateway.StartsWith("https://"))
                    {
                        this.serviceGatewayURL = stringservicegateway;
                    }
                    else
                    {
                        this.serviceGatewayURL = "https://" + stringservicegateway;
                    }
                }
                else
                {
                    // Portal lookup: builds a request XML with the user id, password field,
                    // language and optional private domain and brand, posts it, and reads the
                    // gateway from the reply.
                    string dataStrPost = "";
                    string data = "";

                    debugLog("INFO", "start requestServiceGateway");

                    try
                    {
                        XmlDocument xmlDoc = new XmlDocument();
                        XmlElement XMLinfo;
                        XmlElement XMLElement;

                        // Without usable credentials no request is sent; the id "user" is treated
                        // like an empty one, and status becomes "2".
                        if ((this.userID == "") || (this.userPassword == "") || (this.userID == "user"))
                        {
                            this.status = "2";
                            this.lastError = "2";
                            return;
                        }

                        try
                        {
                            XmlDocument tempxmlDoc = new XmlDocument();
                            // Request body has the shape
                            // <requestservicegateway><userid/><hashpwd/><language/><service>1</service>[<domain/>][<brand/>]<time/></requestservicegateway>,
                            // with domain and brand added only in private mode when set.
                            XMLinfo = tempxmlDoc.CreateElement("requestservicegateway");

                            tempxmlDoc.AppendChild(XMLinfo);

                            XMLElement = tempxmlDoc.CreateElement("userid", "");
                            XMLElement.InnerText = userID;
                            XMLinfo.AppendChild(XMLElement);

                            XMLElement = tempxmlDoc.CreateElement("hashpwd", "");
                            XMLElement.InnerText = userPassword;
                            XMLinfo.AppendChild(XMLElement);

                            XMLElement = tempxmlDoc.CreateElement("language", "");
                            XMLElement.InnerText = userLanguage;
                            XMLinfo.AppendChild(XMLElement);

                            XMLElement = tempxmlDoc.CreateElement("service", "");
                            XMLElement.InnerText = "1";
                            XMLinfo.AppendChild(XMLElement);

                            if (isPrivate && this.PrivateDomain != "")
                            {
                                XMLElement = tempxmlDoc.CreateElement("domain", "");
                                XMLElement.InnerText = PrivateDomain;
                                XMLinfo.AppendChild(XMLElement);
                            }

                            if (isPrivate && this.PrivateBrand != "")
                            {
                                XMLElement = tempxmlDoc.CreateElement("brand", "");
                                XMLElement.InnerText = PrivateBrand;
                                XMLinfo.AppendChild(XMLElement);
                            }

                            // The time element uses DateTime.Now.ToString(), so its format follows
                            // the current culture.
                            XMLElement = tempxmlDoc.CreateElement("time", "");
                            XMLElement.InnerText = System.DateTime.Now.ToString();
                            XMLinfo.AppendChild(XMLElement);

                            dataStrPost = tempxmlDoc.OuterXml;

                            XMLElement = null;
                            XMLinfo = null;
                            tempxmlDoc = null;
                        }
                        catch (Exception er)
                        {
                        }
                        // If building the XML failed, dataStrPost is still empty and postData
                        // switches to GET with no body.
                        data = postData(this.servicePortalURL + "/member/requestservicegateway/", dataStrPost);
                        // Status 2 is checked by substring before parsing; OpenIdLoginStatus2OP
                        // may clear stored credentials and call Application.Exit, and control
                        // still returns here to set status 2.
                        if (data.IndexOf("<status>2</status>") != -1)
                        {
                            debugLog("ERROR", "requestServiceGateway Status = 2");
                            OpenIdLoginStatus2OP();
                            this.status = "2";
                            this.lastError = "2";
                            return;
                        }
                        // A network failure gives "<status>999</status>"; it parses, but has no
                        // requestservicegateway root, so the lookups below throw into the empty
                        // catch and the URL is left as it was.
                        xmlDoc.LoadXml(data);
                        try
                        {
                            // The status element is only logged; success is judged solely by
                            // whether a gateway URL is found.
                            XmlNodeList reqService = xmlDoc.SelectNodes("requestservicegateway");
                            debugLog("INFO", "serviceGatewayURL status = " + reqService.Item(0).SelectNodes("status").Item(0).InnerText);
                            // Public accounts prefer the servicegateway element and fall back to
                            // wesservicegateway; private accounts try them in the reverse order.
                            if (isPrivate == false)
                            {
                                try
                                {
                                    serviceGatewayURL = reqService.Item(0).SelectNodes("servicegateway").Item(0).InnerText;
                                }
                                catch
                                {
                                    serviceGatewayURL = "";
                                }
                                if (serviceGatewayURL == "")
                                {
                                    serviceGatewayURL = reqService.Item(0).SelectNodes("wesservicegateway").Item(0).InnerText;
                                }
                            }
                            else
                            {
                                try
                                {
                                    serviceGatewayURL = reqService.Item(0).SelectNodes("wesservicegateway").Item(0).InnerText;
                                }
                                catch
                                {
                                    serviceGatewayURL = "";
                                }
                                if (serviceGatewayURL == "")
                                {
                                    serviceGatewayURL = reqService.Item(0).SelectNodes("servicegateway").Item(0).InnerText;
                                }
                            }
                            debugLog("INFO", "serviceGatewayURL = " + serviceGatewayURL);
                        }
                        catch
                        {

                        }
                        // An empty gateway after the lookup ends the call with status 999 and no
                        // exception.
                        if (serviceGatewayURL == "")
                        {
                            this.status = "999";
                            this.lastError = "999";
                            return;
                        }

                        // The property setter already forces https, so this step only matters for
                        // values it left unchanged.
                        if (serviceGatewayURL.StartsWith("http://") == true)
                        {
                            serviceGatewayURL = serviceGatewayURL.Replace("http://", "https://");
                        }
                        else if (serviceGatewayURL.StartsWith("https://") == false)
                        {
                            serviceGatewayURL = "https://" + stringservicegateway;
                        }
                        xmlDoc = null;
                    }
                    catch (Exception er)
                    {
                        debugLog("ERROR", "requestServiceGateway error : " + er.Message);
                        this.status = "-999";
                        this.lastError = "-999";
                        serviceGatewayURL = "";
                    }

                }
            }
        }
        #endregion requestServiceGateway
        #region "Reg_GetCurrentUser"
        /// <summary>
        /// Opens the current-user subkey for read and write, creating it when absent, and returns
        /// null on any failure after logging it; callers use the result inside their own try
        /// blocks.
        /// </summary>
        RegistryKey Reg_GetCurrentUser(string regPath)
        {
            RegistryKey reg = null;
            try
            {
                // Named without a trailing '\', as Windows names it: Mono keeps "key\" apart from "key".
                reg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(regPath.TrimEnd('\\'), RegistryKeyPermissionCheck.ReadWriteSubTree);
            }
            catch (Exception er)
            {
                debugLog("INFO", "Reg_GetCurrentUser1 error:" + er.Message);
            }

            return reg;
        }
        /// <summary>
        /// Same as the one-argument overload but with the permission check chosen by the caller.
        /// </summary>
        RegistryKey Reg_GetCurrentUser(string regPath, RegistryKeyPermissionCheck RegistryKeyPermission)
        {
            RegistryKey reg = null;
            try
            {
                reg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(regPath.TrimEnd('\\'), RegistryKeyPermission);
            }
            catch (Exception er)
            {
                debugLog("INFO", "Reg_GetCurrentUser2 error:" + er.Message);
            }

            return reg;
        }
        #endregion
        #region "OpenIdLoginStatus2OP"
        /// <summary>
        /// Runs only for OpenID logins: clears the stored OpenID data and password in the product's
        /// base key, then asks the application to exit.
        /// </summary>
        private void OpenIdLoginStatus2OP()
        {
            if (this.PrivateOpenIDLogin)
            {
                RegistryKey Regkey;
                try
                {
                    Regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                    Regkey.SetValue("OIDRR", "");
                    Regkey.SetValue("USERPASSWORD", "");
                }
                catch (Exception er)
                {
                    debugLog("Error", "OpenIdLoginStatus2OP error " + er.Message);
                }
                Regkey = null;

                debugLog("Error", "OpenIdLoginStatus2OP End App");
                // Application.Exit returns to its caller, so the status assignments that follow
                // this method in requestServiceGateway and requestToken still run.
                System.Windows.Forms.Application.Exit();
            }
        }
        #endregion

        public string serviceGatewayURL
        {
            get
            {
                // The getter writes the normalised form back into the public field, so a raw value
                // assigned to inserviceGatewayURL directly is corrected on the next read.
                inserviceGatewayURL = inserviceGatewayURL.ToLower();
                if (inserviceGatewayURL.Trim().Length > 0)
                {
                    if (inserviceGatewayURL.StartsWith("http://"))
                    {
                        inserviceGatewayURL = inserviceGatewayURL.Replace("http://", "https://");
                    }
                    else if (inserviceGatewayURL.StartsWith("https://"))
                    {

                    }
                    else
                    {
                        inserviceGatewayURL = "https://" + inserviceGatewayURL;
                    }
                }
                return inserviceGatewayURL;
            }
            // ToLower is called on value, so assigning null throws a NullReferenceException;
            // callers clear the URL by assigning the empty string.
            set
            {
                inserviceGatewayURL = value.ToLower();
                if (inserviceGatewayURL.Trim().Length > 0)
                {
                    if (inserviceGatewayURL.StartsWith("http://"))
                    {
                        inserviceGatewayURL = inserviceGatewayURL.Replace("http://", "https://");
                    }
                    else if (inserviceGatewayURL.StartsWith("https://"))
                    {

                    }
                    else
                    {
                        inserviceGatewayURL = "https://" + inserviceGatewayURL;
                    }
                }
            }
        }


        #region "makeAuthorizeString"
        /// <summary>
        /// Returns milliseconds since 1970-01-01 for the given DateTime as a whole number stored in
        /// a double; the time-zone offset is read but does not enter the result.
        /// </summary>
        public static double GetTimestamp(DateTime now)
        {
            double timeZone = TimeZone.CurrentTimeZone.GetUtcOffset(DateTime.Now).TotalHours;
            DateTime vart = new DateTime(1970, 1, 1);
            // DateTime.Now has Kind Local, so the count is measured from midnight 1970 in local
            // time rather than UTC.
            double varTicks = now.Subtract(vart).TotalMilliseconds;
            // Rounds to the nearest whole millisecond, so 1500.6 becomes 1501, and the double is
            // kept as the return type.
            varTicks = Convert.ToInt64(varTicks);
            return varTicks;
        }
        /// <summary>
        /// Signs input with HMAC-SHA1 using the UTF-8 bytes of key and returns the Base64 digest in
        /// URL-encoded form with uppercase percent escapes.
        /// </summary>
        public static string doHMacSH1(string input, string key)
        {
            string retStr = "";
            byte[] binaryKey = Encoding.UTF8.GetBytes(key);
            using (HMACSHA1 hmac = new HMACSHA1(binaryKey))
            {
                byte[] data = hmac.ComputeHash(Encoding.UTF8.GetBytes(input));
                string base64Str = Convert.ToBase64String(data);
                // Base64 output can contain '+', '/' and '=', which become %2B, %2F and %3D here.
                retStr = UrlEncodeUpperCase(base64Str);
            }
            return retStr;
        }
        /// <summary>
        /// HttpUtility.UrlEncode emits lowercase hex escapes; the regex uppercases only those, so
        /// "a=b&amp;c" gives "a%3db%26c" and then "a%3Db%26c"; a space is still encoded as '+'.
        /// </summary>
        public static string UrlEncodeUpperCase(string value)
        {
            value = HttpUtility.UrlEncode(value);
            return Regex.Replace(value, "(%[0-9a-f][0-9a-f])", match => match.ToString().ToUpper());
        }

        /// <summary>
        /// Builds the Authorization header value used for home-mode token requests, signed with
        /// stringProgKey.
        /// </summary>
        public string makeAuthorizeString()
        {
            // Must run before the key is read, because GetSID sets stringProgKey; only that side
            // effect is used here.
            GetSID();
            string signatureMethodStr = "HMAC-SHA1";
            string timestampStr = Convert.ToString(GetTimestamp(DateTime.Now));
            // The nonce equals the timestamp, so two headers built in the same millisecond are
            // identical.
            string nonceStr = timestampStr;
            StringBuilder argumentStr = new StringBuilder();
            argumentStr.Append("nonce=")
                .Append(nonceStr)
                .Append("&signature_method=")
                .Append(signatureMethodStr)
                .Append("&timestamp=")
                .Append(timestampStr);
            // The whole argument string is encoded, so for timestamp T the signed input is
            // "nonce%3DT%26signature_method%3DHMAC-SHA1%26timestamp%3DT".
            string inputArgumentString = UrlEncodeUpperCase(argumentStr.ToString());
            string signatureValue = doHMacSH1(inputArgumentString, stringProgKey);
            StringBuilder authorizeHeaderValueStr = new StringBuilder();
            // Result looks like
            // signature_method="HMAC-SHA1",timestamp="T",nonce="T",signature="S", where S is the
            // URL-encoded Base64 digest.
            authorizeHeaderValueStr.Append("signature_method=\"")
                .Append(signatureMethodStr)
                .Append("\",")
                .Append("timestamp=\"")
                .Append(timestampStr)
                .Append("\",")
                .Append("nonce=\"")
                .Append(nonceStr)
                .Append("\",")
                .Append("signature=\"")
                .Append(signatureValue)
                .Append("\"");
            return authorizeHeaderValueStr.ToString();
        }
        #endregion

        /// <summary>
        /// Logs in and fetches a session token: ensures a gateway URL, encrypts the password,
        /// builds or takes the reply XML, and on status "0" fills tokenString, relay URLs,
        /// fileRelayURL and package limits; it returns the status string, "2" or "".
        /// </summary>
        public string requestToken()
        {
            string stringBuilder;
            string ServiceGateway;
            XmlDocument xmlDoc = new XmlDocument();

            debugLog("INFO", "start requesttoken");

            #region "pw encrypt"
            try
            {
                // Resolves the gateway on demand; if that still fails, the status set by
                // requestServiceGateway is copied into status and "" is returned.
                if (this.serviceGatewayURL == "")
                {
                    debugLog("INFO", "serviceGatewayURL is null");
                    this.requestServiceGateway();
                    if (serviceGatewayURL == "")
                    {
                        this.status = lastError;
                        return "";
                    }
                }

                byte[] desKey, desIV;

                System.Text.Encoding Unicodeen = System.Text.Encoding.UTF8;
                // GetSID as shown always returns "10001", so the first key is chosen; the other
                // branches apply only for other ids, and each comparison calls GetSID again, which
                // resets stringProgKey.
                if (GetSID() == "10001")
                {
                    desKey = System.Convert.FromBase64String("ft//qfOM00H/Ngvpo2x5uH3MUFUmh68c");
                }
                else if (GetSID() == "10010")
                {
                    desKey = System.Convert.FromBase64String("NgPcsXvB2Ii8m43F7TnX4UTHypWyqd27");
                }
                else if (GetSID() == "54591413")
                {
                    desKey = System.Convert.FromBase64String("4MUV2ZhJVfey7EUA41YccujpteDjrn/V");
                }
                else
                {

                    desKey = System.Convert.FromBase64String("ZA0zymbTMMiIqBfOUGymdcKbd0GPeL2D");
                }
                // The eight-byte IV is passed to Des3 alongside the key; the password is taken as
                // UTF-8 bytes.
                desIV = new byte[] { 0X01, 0X02, 0X03, 0X04, 0X05, 0X06, 0X07, 0X08 };
                byte[] byteNormal = Unicodeen.GetBytes(userPassword);

                // The password is encoded and then decoded again with the same key and IV; only
                // the encoded bytes, as Base64 in spw, go into the request.
                byte[] byteDes3Encryptedpw = Des3.Des3EncodeECB(desKey, desIV, byteNormal);
                byte[] byteDes3Decryptedpw = Des3.Des3DecodeECB(desKey, desIV, byteDes3Encryptedpw);

                string spw = System.Convert.ToBase64String(byteDes3Encryptedpw);
                string spw1 = System.Text.Encoding.UTF8.GetString(byteDes3Decryptedpw);
                #endregion pw encrypt
                #region "build XMLinfo"
                stringBuilder = "";
                // Without OpenID the request XML is built here and posted; with OpenID the preset
                // reply is used instead, in the else branch below.
                if (PrivateOpenIDLogin == false)
                {
                    if (isPrivate == false)
                    {
                        try
                        {
                            XmlDocument tempXmlDoc = new XmlDocument();
                            XmlElement XMLinfo;
                            XmlElement XMLElement;
                            // Home mode sends only the user id and access code under an
                            // obtaintoken root, whatever isPrivate says; the password fields are
                            // not sent.
                            if (HomeCloud_isHomeCloud == true)
                            {
                                XMLinfo = tempXmlDoc.CreateElement("obtaintoken");
                                tempXmlDoc.AppendChild(XMLinfo);

                                XMLElement = tempXmlDoc.CreateElement("userid", "");
                                XMLElement.InnerText = userID;
                                XMLinfo.AppendChild(XMLElement);

                                XMLElement = tempXmlDoc.CreateElement("accesscode", "");
                                XMLElement.InnerText = HomeCloud_accesscode;
                                XMLinfo.AppendChild(XMLElement);
                            }
                            else
                            {
                                // Public request: <aaa> with userid, the password lowercased as
                                // hashpwd, the encrypted password as symmetrypwd, progkey,
                                // isswitchassigned 0, an optional previous token and a time
                                // element.
                                XMLinfo = tempXmlDoc.CreateElement("aaa");
                                tempXmlDoc.AppendChild(XMLinfo);

                                XMLElement = tempXmlDoc.CreateElement("userid", "");
                                XMLElement.InnerText = userID;
                                XMLinfo.AppendChild(XMLElement);

                                if (isPrivate == false)
                                {
                                    XMLElement = tempXmlDoc.CreateElement("hashpwd", "");
                                    // Inside this public branch isPrivate is false, so the hash
                                    // element is always added; only its lowercased form is sent.
                                    XMLElement.InnerText = userPassword.ToLower();
                                    XMLinfo.AppendChild(XMLElement);
                                }
                                XMLElement = tempXmlDoc.CreateElement("symmetrypwd", "");
                                XMLElement.InnerText = spw;
                                XMLinfo.AppendChild(XMLElement);

                                XMLElement = tempXmlDoc.CreateElement("progkey", "");
                                XMLElement.InnerText = stringProgKey;
                                XMLinfo.AppendChild(XMLElement);

                                XMLElement = tempXmlDoc.CreateElement("isswitchassigned", "");
                                XMLElement.InnerText = "0";
                                XMLinfo.AppendChild(XMLElement);

                                // A previously issued token is sent back when one is kept in
                                // lastTokenString; an empty value leaves the element out.
                                if (lastTokenString != "")
                                {
                                    XMLElement = tempXmlDoc.CreateElement("token", "");
                                    XMLElement.InnerText = lastTokenString;
                                    XMLinfo.AppendChild(XMLElement);
                                }

                                XMLElement = tempXmlDoc.CreateElement("time", "");
                                XMLElement.InnerText = System.DateTime.Now.ToString();
                                XMLinfo.AppendChild(XMLElement);
                            }

                            stringBuilder = tempXmlDoc.OuterXml;
                            XMLElement = null;
                            XMLinfo = null;
                            tempXmlDoc = null;
                        }
                        catch (Exception er)
                        {
                        }
                    }
                    else
                    {
                        try
                        {
                            XmlDocument tempXmlDoc = new XmlDocument();
                            XmlElement XMLinfo;
                            XmlElement XMLElement;
                            if (HomeCloud_isHomeCloud == true)
                            {
                                XMLinfo = tempXmlDoc.CreateElement("obtaintoken");
                                tempXmlDoc.AppendChild(XMLinfo);

                                XMLElement = tempXmlDoc.CreateElement("userid", "");
                                XMLElement.InnerText = userID;
                                XMLinfo.AppendChild(XMLElement);

                                XMLElement = tempXmlDoc.CreateElement("accesscode", "");
                                XMLElement.InnerText = HomeCloud_accesscode;
                                XMLinfo.AppendChild(XMLElement);
                            }
                            else
                            {
                                // Private request: like the public one but without hashpwd, with
                                // optional brand and authdomain elements added when set.
                                XMLinfo = tempXmlDoc.CreateElement("aaa");
                                tempXmlDoc.AppendChild(XMLinfo);

                                XMLElement = tempXmlDoc.CreateElement("userid", "");
                                XMLElement.InnerText = userID;
                                XMLinfo.AppendChild(XMLElement);


                                XMLElement = tempXmlDoc.CreateElement("symmetrypwd", "");
                                XMLElement.InnerText = spw;
                                XMLinfo.AppendChild(XMLElement);

                                XMLElement = tempXmlDoc.CreateElement("progkey", "");
                                XMLElement.InnerText = stringProgKey;
                                XMLinfo.AppendChild(XMLElement);

                                XMLElement = tempXmlDoc.CreateElement("isswitchassigned", "");
                                XMLElement.InnerText = "0";
                                XMLinfo.AppendChild(XMLElement);

                                if (lastTokenString != "")
                                {
                                    XMLElement = tempXmlDoc.CreateElement("token", "");
                                    XMLElement.InnerText = lastTokenString;
                                    XMLinfo.AppendChild(XMLElement);
                                }

                                if (this.PrivateBrand != "")
                                {
                                    XMLElement = tempXmlDoc.CreateElement("brand", "");
                                    XMLElement.InnerText = PrivateBrand;
                                    XMLinfo.AppendChild(XMLElement);
                                }

                                if (this.PrivateAuthdomain != "")
                                {
                                    XMLElement = tempXmlDoc.CreateElement("authdomain", "");
                                    XMLElement.InnerText = PrivateAuthdomain;
                                    XMLinfo.AppendChild(XMLElement);
                                }

                                XMLElement = tempXmlDoc.CreateElement("time", "");
                                XMLElement.InnerText = System.DateTime.Now.ToString();
                                XMLinfo.AppendChild(XMLElement);
                            }
                            stringBuilder = tempXmlDoc.OuterXml;
                            XMLElement = null;
                            XMLinfo = null;
                            tempXmlDoc = null;
                        }
                        catch (Exception er)
                        {
                        }
                    }

                    // Home mode posts to the obtaintoken endpoint with a signed Authorization
                    // header; all other modes post to requesttoken without one.
                    if (HomeCloud_isHomeCloud == true)
                    {
                        // A fresh header is built for each request, so its timestamp always
                        // matches this call.
                        string requestTokenAuthorizeString = makeAuthorizeString();
                        ServiceGateway = postData(serviceGatewayURL + "/member/obtaintoken/", stringBuilder, requestTokenAuthorizeString);

                        debugLog("INFO", serviceGatewayURL + "/member/obtaintoken/");
                        if (ShowAllLog) debugLog("INFO", "Authorization:" + requestTokenAuthorizeString);
                    }
                    else
                    {
                        ServiceGateway = postData(serviceGatewayURL + "/member/requesttoken/", stringBuilder);
                        debugLog("INFO", serviceGatewayURL + "/member/requesttoken/");
                    }
                    
                }
                #endregion


                else
                {
                    // OpenID logins skip the network entirely; the string stored earlier in
                    // PrivateOpenIDRequestTokenReturn is treated as the reply.
                    ServiceGateway = PrivateOpenIDRequestTokenReturn;
                }
                // Status 2 in the reply clears OpenID data when that mode is on, then
                // CallApiStatus2OP clears stored token or password and requests exit; "2" is
                // returned to the caller.
                if (ServiceGateway.IndexOf("<status>2</status>") != -1)
                {
                    OpenIdLoginStatus2OP();
                    this.status = "2";
                    this.lastError = "2";
                    CallApiStatus2OP();
                    return "2";
                }
                else if (ServiceGateway.IndexOf("<status>20</status>") != -1)
                {
                    // Status 20 clears the stored password, sets the reset flag and requests exit
                    // through CallApiStatusNeedResetPwd, returning an empty string.
                    debugLog("ERROR", "requestToken: status 20");
                    CallApiStatusNeedResetPwd();
                    return "";
                }
                // In private mode any non-empty reply whose status is not 0, 2, 5, 999 or a
                // negative number is treated as a password problem; for example
                // "<status>7</status>" clears credentials, requests exit and returns "2".
                if (isPrivate)
                {
                    if (string.IsNullOrEmpty(ServiceGateway)==false && 
                        ServiceGateway.IndexOf("<status>0</status>") == -1 && 
                        ServiceGateway.IndexOf("<status>2</status>") == -1 && 
                        ServiceGateway.IndexOf("<status>5</status>") == -1 && 
                        ServiceGateway.IndexOf("<status>999</status>") == -1 && 
                        ServiceGateway.IndexOf("<status>-") == -1)
                    {
                        CallApiStatusNeedResetPwd();
                        debugLog("ERROR", "requestToken err:" + ServiceGateway);
                        return "2";
                    }
                }

                // An empty reply or malformed XML throws here and is reported as "-999" by the
                // outer catch.
                xmlDoc.LoadXml(ServiceGateway);

                XmlNodeList xmlAAAInfo;
                // The root element must match the request shape: obtaintoken in home mode, aaa
                // otherwise; a postData failure reply has neither root, so the status lookup
                // throws and the call ends with "-999".
                if (HomeCloud_isHomeCloud)
                {
                    xmlAAAInfo = xmlDoc.SelectNodes("obtaintoken");
                }
                else
                {
                    xmlAAAInfo = xmlDoc.SelectNodes("aaa");
                }

                // A reply without a status element also throws, clearing tokenString and the
                // gateway in the catch below.
                this.status = xmlAAAInfo.Item(0).SelectNodes("status").Item(0).InnerText;
                this.lastError = this.status;
                debugLog("INFO", "requesttoken response status = " + this.status);
                // Only status "0" stores results; any other parsed status is returned with the
                // previous token, relays and limits left untouched.
                if (this.status == "0")
                {
                    // Shares the confirmed gateway with the ServerURL object given to the
                    // constructor, so other users of that object see it.
                    SURL1.ServiceGatewayURL = this.serviceGatewayURL;
                    this.tokenString = xmlAAAInfo.Item(0).SelectNodes("token").Item(0).InnerText;

                    if (HomeCloud_isHomeCloud)
                    {
                        #region "inforelay"
                        // Home mode: each relay host from the reply gets HomeCloud_SSL_Port added
                        // and an https scheme; a relay entry that throws is logged and skipped,
                        // leaving the rest of the list intact.
                        SURL1.ininfoRelayURL.Clear();
                        for (int tI = 0; tI < xmlAAAInfo.Item(0).SelectNodes("inforelay").Count; tI++)
                        {
                            String thisDomain;
                            try
                            {
                                thisDomain = xmlAAAInfo.Item(0).SelectNodes("inforelay").Item(tI).InnerText;
                                if (thisDomain.IndexOf("/") >= 0)
                                {
                                    // IndexOf returning 0 counts as absent here too, since the
                                    // test is <= 0; only a match after the first character counts
                                    // as having the port.
                                    if (thisDomain.IndexOf(":" + HomeCloud_SSL_Port) <= 0)
                                    {
                                        int tJ = 0;
                                        tJ = thisDomain.IndexOf("/");
                                        thisDomain = thisDomain.Substring(0, tJ) + ":" + HomeCloud_SSL_Port + thisDomain.Substring(tJ);
                                    }
                                    // Fallbacks if insertion before the slash still left no port:
                                    // a ".1/" segment receives the port, and failing that the port
                                    // is appended at the end.
                                    if (thisDomain.IndexOf(":" + HomeCloud_SSL_Port) <= 0) thisDomain = thisDomain.Replace(".1/", ".1:" + HomeCloud_SSL_Port + "/");
                                    if (thisDomain.IndexOf(":" + HomeCloud_SSL_Port) <= 0) thisDomain = thisDomain + ":" + HomeCloud_SSL_Port;
                                }
                                else
                                {
                                    // A host with no path simply gets the port appended, so
                                    // "relay" becomes "relay:8443".
                                    thisDomain = thisDomain + ":" + HomeCloud_SSL_Port;
                                }
                                debugLog("INFO", "requesttoken ininfoRelayURL = " + thisDomain);
                                SURL1.ininfoRelayURL.Add("https://" + thisDomain);
                            }
                            catch (Exception er)
                            {
                                debugLog("INFO", "requesttoken ininfoRelayURL = " + er.Message);
                            }
                        }
                        #endregion inforelay
                        #region "webrelay"
                        // Web relays go through the same port and scheme rewriting as the info
                        // relays above.
                        SURL1.inwebRelayURL.Clear();
                        for (int tI = 0; tI < xmlAAAInfo.Item(0).SelectNodes("webrelay").Count; tI++)
                        {
                            String thisDomain;
                            try
                            {
                                thisDomain = xmlAAAInfo.Item(0).SelectNodes("webrelay").Item(tI).InnerText;
                                if (thisDomain.IndexOf("/") >= 0)
                                {
                                    if (thisDomain.IndexOf(":" + HomeCloud_SSL_Port) <= 0)
                                    {
                                        int tJ = 0;
                                        tJ = thisDomain.IndexOf("/");
                                        thisDomain = thisDomain.Substring(0, tJ) + ":" + HomeCloud_SSL_Port + thisDomain.Substring(tJ);
                                    }
                                    if (thisDomain.IndexOf(":" + HomeCloud_SSL_Port) <= 0) thisDomain = thisDomain.Replace(".1/", ".1:" + HomeCloud_SSL_Port + "/");
                                    if (thisDomain.IndexOf(":" + HomeCloud_SSL_Port) <= 0) thisDomain = thisDomain + ":" + HomeCloud_SSL_Port;
                                }
                                else
                                {
                                    thisDomain = thisDomain + ":" + HomeCloud_SSL_Port;
                                }
                                debugLog("INFO", "requesttoken inwebRelayURL = " + thisDomain);
                                SURL1.inwebRelayURL.Add("https://" + thisDomain);
                            }
                            catch (Exception er)
                            {
                                debugLog("INFO", "requesttoken inwebRelayURL = " + er.Message);
                            }
                        }
                        #endregion webrelay
                        #region "filerelay"
                        // The file relay is a single element; the port checks here search for the
                        // port number without the leading colon.
                        try
                        {
                            String thisDomain;
                            thisDomain = xmlAAAInfo.Item(0).SelectNodes("filerelay").Item(0).InnerText;
                            if (thisDomain.IndexOf("/") >= 0)
                            {
                                if (thisDomain.IndexOf(HomeCloud_SSL_Port) <= 0)
                                {
                                    int tJ = 0;
                                    tJ = thisDomain.IndexOf("/");
                                    thisDomain = thisDomain.Substring(0, tJ) + ":" + HomeCloud_SSL_Port + thisDomain.Substring(tJ);
                                }
                                if (thisDomain.IndexOf(HomeCloud_SSL_Port) <= 0) thisDomain = thisDomain.Replace(".1/", ".1:" + HomeCloud_SSL_Port + "/");
                                if (thisDomain.IndexOf(HomeCloud_SSL_Port) <= 0) thisDomain = thisDomain + ":" + HomeCloud_SSL_Port;
                            }
                            else
                            {
                                thisDomain = thisDomain + ":" + HomeCloud_SSL_Port;
                            }
                            debugLog("INFO", "requesttoken fileRelayURL = " + thisDomain);
                            this.fileRelayURL = "https://" + thisDomain;
                        }
                        catch (Exception er)
                        {
                            debugLog("INFO", "requesttoken fileRelayURL = " + er.Message);
                            // If the rewrite throws, the raw element text is stored without scheme
                            // or port; if the element is missing this line throws as well and the
                            // outer catch reports "-999".
                            this.fileRelayURL = xmlAAAInfo.Item(0).SelectNodes("filerelay").Item(0).InnerText;
                        }
                        #endregion filerelay
                    }
                    else
                    {
                        #region "OMNISTORE"
                        #region "inforelay"
                        SURL1.ininfoRelayURL.Clear();
                        for (int tI = 0; tI < xmlAAAInfo.Item(0).SelectNodes("inforelay").Count; tI++)
                        {
                            string temString;

                            temString = "https://" + xmlAAAInfo.Item(0).SelectNodes("inforelay").Item(tI).InnerText;
                            SURL1.ininfoRelayURL.Add(temString);

                            debugLog("INFO", "requesttoken ininfoRelayURL = " + temString);
                        }
                        #endregion inforelay

                        this.fileRelayURL = "http://" + xmlAAAInfo.Item(0).SelectNodes("filerelay").Item(0).InnerText;

                        #region "webrelay"
                        SURL1.inwebRelayURL.Clear();
                        for (int tI = 0; tI < xmlAAAInfo.Item(0).SelectNodes("webrelay").Count; tI++)
                        {
                            string temString;
                            temString = "https://" + xmlAAAInfo.Item(0).SelectNodes("webrelay").Item(tI).InnerText;
                            SURL1.inwebRelayURL.Add(temString);
                            debugLog("INFO", "requesttoken inwebRelayURL = " + temString);
                        }
                        #endregion webrelay
                        #endregion
                    }
                    // A successful login resets etagString to "0".
                    this.etagString = "0";
                    XmlNodeList xmlPackageInfo;
                    // The first package element must contain display, maxfilesize and maxbackuppc;
                    // if any is missing the exception reaches the outer catch and the call reports
                    // "-999".
                    xmlPackageInfo = xmlAAAInfo.Item(0).SelectNodes("package");
                    this.packageDisplay = xmlPackageInfo.Item(0).SelectNodes("display").Item(0).InnerText;
                    this.maxfilesize = xmlPackageInfo.Item(0).SelectNodes("maxfilesize").Item(0).InnerText;

                    this.maxBackupPC = xmlPackageInfo.Item(0).SelectNodes("maxbackuppc").Item(0).InnerText;

                    debugLog("INFO", "requesttoken response packageDisplay = " + this.packageDisplay);
                    debugLog("INFO", "requesttoken response maxBackupPC = " + this.maxBackupPC);
                    xmlDoc = null;
                }
                return status;
            }
            catch (Exception er)
            {
                // Any failure resets status and lastError to "-999" and empties tokenString and
                // the gateway URL, so the next call resolves the gateway again.
                debugLog("Error", "requesttoken error:" + er.Message);
                this.status = "-999";
                this.lastError = "-999";
                this.tokenString = "";
                serviceGatewayURL = "";
                return status;
            }
        }
        #region "CallApiStatus2OP"
        /// <summary>
        /// Reacts to status 2 from the token request: OpenID logins lose the stored OpenID data and
        /// password and get OpenID2 set to "1"; other logins lose the Token in the user's
        /// BackupSetting subkey. Exit is requested in every case.
        /// </summary>
        private void CallApiStatus2OP()
        {
            try
            {
                RegistryKey Regkey;
                if (PrivateOpenIDLogin)
                {
                    Regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                    Regkey.SetValue("OIDRR", "");
                    Regkey.SetValue("USERPASSWORD", "");

                    if (PrivateOpenIDLogin) Regkey.SetValue("OpenID2", "1");
                }
                else
                {
                    // The per-user subkey path embeds userID, so the token cleared is the one
                    // stored for the current account.
                    Regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupSetting"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                    Regkey.SetValue("Token", "");
                    Regkey.Close();
                }
                Regkey = null;
            }
            catch
            {
            }
            // Exit is requested even when the registry writes above failed, since their errors are
            // swallowed.
            debugLog("Error", "CallApiStatus2OP End App");
            System.Windows.Forms.Application.Exit();
        }
        #endregion
        #region "CallApiStatusNeedResetPwd"        
        /// <summary>
        /// Clears the stored password and OpenID data, sets NeedResetPassword to "1", clears the
        /// per-user Token, then requests exit; the two registry steps run in separate try blocks so
        /// a failure in one does not skip the other.
        /// </summary>
        private void CallApiStatusNeedResetPwd()
        {
            RegistryKey Regkey;
            try
            {
                Regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                Regkey.SetValue("OIDRR", "");
                Regkey.SetValue("USERPASSWORD", "");
                Regkey.SetValue("NeedResetPassword", "1");
            }
            catch (Exception er)
            {
                debugLog("Error", "CallApiStatusNeedResetPwd error " + er.Message);
            }

            try
            {
                Regkey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + userID + @"\BackupSetting"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                Regkey.SetValue("Token", "");
                Regkey.Close();
            }
            catch
            {
            }
            Regkey = null;
            debugLog("Error", "CallApiStatusNeedResetPwd End App");
            System.Windows.Forms.Application.Exit();
        }
        #endregion

        /// <summary>
        /// Reports true only when the HCLA value in the product's base key is the string "1"; a
        /// missing key or value, or any error, gives false.
        /// </summary>
        public bool HomeCloud_isLocalAccess()
        {
            try
            {
                RegistryKey Regkey1;
                Regkey1 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"));
                if ((string)Regkey1.GetValue("HCLA") == "1") return true;
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Convenience overload that sends no Authorization header.
        /// </summary>
        string postData(string rUrl, string dataStr)
        {
            return postData(rUrl, dataStr, "");
        }
        /// <summary>
        /// Sends one request and returns the response text, or "&lt;status&gt;999&lt;/status&gt;"
        /// on any exception, so callers detect failure by that status rather than by catching.
        /// </summary>
        string postData(string rUrl, string dataStr, string AuthorizeString)
        {
            #region "postData" 
            string rawResponse = "";
            int uploadSpeedInKbps = 0;

            // Called for its fixed id, which goes into the cookie as sid; it also resets
            // stringProgKey.
            string sidmd5 = GetSID();
            try
            {
                DateTime rTimeReq, rTimeResp;
                WebRequest Request = WebRequest.Create(rUrl);

                Obsaza.Utility.SimpleEncrypt SimpEnc = new Obsaza.Utility.SimpleEncrypt();
                // With encryptedAPI "1" the body is passed through SimpleEncrypt before sending,
                // and the response is decrypted later with the same instance.
                if (this.encryptedAPI == "1") dataStr = SimpEnc.StringEncrypt(dataStr);


                // An empty body selects GET, any other body POST.
                if ((dataStr.Length > 0))
                {
                    Request.Method = "POST";
                }
                else
                {
                    Request.Method = "GET";
                }

                // A null key here throws into the generic catch, so a registry failure makes the
                // whole request return the 999 status element.
                RegistryKey Regkey1 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"));


                // Stores the time of this request as year/month/day hour:minute:second without
                // zero padding.
                Regkey1.SetValue("SystemTrayStatus", System.DateTime.Now.Year + "/" + System.DateTime.Now.Month + "/" + System.DateTime.Now.Day + " " +
                                System.DateTime.Now.Hour + ":" + System.DateTime.Now.Minute + ":" + System.DateTime.Now.Second); 
                try
                {
                    // Convert.ToInt32 on a null string gives 0, so a missing speed value turns
                    // pacing off; a failure on any of these reads resets all proxy fields and
                    // disables the proxy.
                    uploadSpeedInKbps = Convert.ToInt32((string)Regkey1.GetValue("UploadSpeedInKbps"));
                    enableProxy = (string)Regkey1.GetValue("UseProxy");
                    proxyID = (string)Regkey1.GetValue("ProxyUID");
                    proxyPassword = (string)Regkey1.GetValue("ProxyPassword");
                    proxyIP = (string)Regkey1.GetValue("ProxyUrl");
                    proxyPort = (string)Regkey1.GetValue("ProxyPort");
                }
                catch (Exception er)
                {

                    uploadSpeedInKbps = 0;
                    enableProxy = "N";
                    proxyID = "";
                    proxyPassword = "";
                    proxyIP = "";
                    proxyPort = "";
                }

                #region"Custom Set Proxy Info"
                Regkey1.Close();
                Regkey1 = null;

                // "Y" uses the proxy host and port from the registry, adding credentials only when
                // a proxy user id is stored; proxyDomain is a field that this method does not read
                // from the registry.
                if (enableProxy == "Y")
                {
                    ServicePointManager.Expect100Continue = false;
                    string strProxy = "http://" + proxyIP + ":" + proxyPort + "/";
                    WebProxy proxy = new WebProxy(strProxy);
                    if (proxyID.Length > 0)
                    {
                        NetworkCredential nc;
                        nc = new NetworkCredential(proxyID, proxyPassword);
                        if (proxyDomain.Length > 0)
                        {
                            nc.Domain = proxyDomain;
                        }
                        proxy.Credentials = nc;
                    }
                    Request.Proxy = proxy;
                }
                #endregion
                else if (enableProxy == "A")
                {
                    #region"Auto Detect Proxy Info"
                    // "A" reads the system proxy from the current user's Internet Settings key and
                    // uses it with the default network credentials.
                    debugLog("INFO", "Auto detect proxy");

                    int iEnabled = 0;
                    string strProxy = "";

                    RegistryKey Regkey;
                    Regkey = Reg_GetCurrentUser(@"Software\Microsoft\Windows\CurrentVersion\Internet Settings\");
                    try
                    {
                        iEnabled = (int)Regkey.GetValue("ProxyEnable");
                        strProxy = (string)Regkey.GetValue("ProxyServer");
                        // When ProxyServer holds per-scheme entries such as
                        // "http=p1:80;https=p2:443", the http entry is taken, giving "p1:80"; a
                        // single unlabelled server is used as is.
                        string[] spProxy = strProxy.Split(';');
                        for (int i = 0; i < spProxy.Length; i++)
                        {
                            if (spProxy[i].IndexOf("http=") >= 0)
                            {
                                strProxy = spProxy[i].Substring(spProxy[i].IndexOf("http=") + 5);
                            }
                        }
                        debugLog("INFO", "ProxyEnable = " + Convert.ToString(iEnabled));
                        debugLog("INFO", "proxyServer = " + strProxy);
                    }
                    catch (Exception er)
                    {
                        iEnabled = 0;
                        strProxy = "";
                    }
                    // Only a ProxyEnable value of exactly 1 uses the proxy; a missing or
                    // non-integer value counts as disabled.
                    if (iEnabled == 1)
                    {
                        ServicePointManager.Expect100Continue = false;
                        WebProxy proxy = new WebProxy(strProxy);
                        proxy.Credentials = CredentialCache.DefaultNetworkCredentials;
                        Request.Proxy = proxy;
                        debugLog("INFO", "proxy setting ok!");
                    }
                    else
                    {
                        Request.Proxy = null;
                    }
                    #endregion
                }
                else
                {
                    Request.Proxy = null;
                }

                // The header is added only for a non-empty AuthorizeString, so the two-argument
                // overload never sends one.
                if (!string.IsNullOrEmpty(AuthorizeString))
                    Request.Headers.Add("Authorization", AuthorizeString);

                #region"Building Http Header"
                string Cookie;
                // The cookie starts with a fixed version entry and is passed through inlastCommand
                // so data from the previous request can be attached.
                Cookie = @"Cookie=OMNISTORE_VER=1_0;";
                Cookie = inlastCommand.AddLastCommandToHeader(Cookie);
                // Adds the client version, the manufacturer and model fields, the OS major and
                // minor version separated by a space, the sid, and a tick count that makes each
                // cookie differ.
                Cookie = Cookie + ";" +
                    "c=0;" +
                    "v=" + versionString + ";" +
                    "BRIVETIX_MANU=" + this.stringManufacturer + ";" +
                    "BRIVETIX_PROD=" + this.stringProductName + ";" +
                   "OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor) + ";" +
                    "sid=" + sidmd5 + ";" +
                    "rand=" + System.DateTime.Now.Ticks;
                Request.Headers.Add("Cookie", Cookie);
                #endregion

                UTF8Encoding encoding = new UTF8Encoding();
                byte[] ByteData;


                // ContentLength is the UTF-8 byte count of the possibly encrypted body, which can
                // exceed its character count.
                ByteData = encoding.GetBytes(dataStr);
                Request.ContentLength = ByteData.Length;
                Stream stream = Request.GetRequestStream();

                #region"Custom Set Upload Speed"
                // Pacing applies only for speeds from 1 to 1999 and when HomeCloud_isLocalAccess
                // is false; otherwise the body is written in one call.
                if ((uploadSpeedInKbps > 0) && (uploadSpeedInKbps < 2000) && (this.HomeCloud_isLocalAccess() == false))
                {
                    int iBytesPerms = uploadSpeedInKbps;
                    int offset = 0;
                    // Writes 1024-byte chunks with a shorter last one, so a 2500-byte body goes
                    // out as 1024, 1024 and 452 bytes.
                    for (; offset < ByteData.Length; offset += 1024)
                    {
                        if ((ByteData.Length - offset) < 1024)
                        {
                            stream.Write(ByteData, offset, ByteData.Length - offset);
                        }
                        else
                        {
                            stream.Write(ByteData, offset, 1024);
                        }
                        // Integer division sets the pause: a speed of 100 sleeps 10 ms after each
                        // chunk, while any speed above 1000 gives 0 ms.
                        System.Threading.Thread.Sleep(1000 / iBytesPerms);
                    }
                }
                else
                {
                    stream.Write(ByteData, 0, ByteData.Length);
                }
                #endregion

                stream.Close();

                rTimeReq = DateTime.Now;
                // A response with an HTTP error status throws WebException here, which is caught
                // below.
                WebResponse Response = Request.GetResponse();

                StreamReader Reader = new StreamReader(Response.GetResponseStream(), encoding);

                // Reads the body 256 characters at a time into a 257-character buffer until Read
                // returns 0.
                char[] ReadData = new char[257];
                int count = Reader.Read(ReadData, 0, 256);
                while (count > 0)
                {
                    string strReadData = new string(ReadData, 0, count);
                    rawResponse = rawResponse + strReadData;
                    count = Reader.Read(ReadData, 0, 256);
                    strReadData = null;
                }
                Response.Close();

                rTimeResp = DateTime.Now;
                long timeStart;
                timeStart = rTimeResp.Ticks;

                long timeConsume;
                // Measures from the end of the upload to the end of reading the response, in
                // milliseconds; timeStart holds the ticks at that end point.
                timeConsume = (long)(rTimeResp - rTimeReq).TotalMilliseconds;

                string RemoteSite;
                RemoteSite = rUrl;

                // Decryption happens after reading the whole body, so the response is used only in
                // its decrypted form.
                if (encryptedAPI == "1") rawResponse = SimpEnc.StringDecrypt(rawResponse);

                // A size in characters: the sent string, possibly encrypted, plus the decrypted
                // response.
                long totalSize = dataStr.Length + rawResponse.Length;

                // Records this exchange in inlastCommand so the next request's cookie can carry
                // it.
                inlastCommand.setLastCommandData(RemoteSite, timeStart, timeConsume, totalSize);
                encoding = null;
                Reader = null;
                ReadData = null;

                // A successful exchange clears the LCTWS marker; a WebException sets it to "1".
                try
                {
                    Microsoft.Win32.RegistryKey Regkey20 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                    Regkey20.SetValue("LCTWS", "");
                }
                catch { }
                return rawResponse;
            }
            catch (WebException e)
            {                
                // Only network or HTTP errors set the marker; other exceptions return the same
                // status text without touching it.
                try
                {
                    Microsoft.Win32.RegistryKey Regkey20 = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel"), RegistryKeyPermissionCheck.ReadWriteSubTree);
                    Regkey20.SetValue("LCTWS", "1");
                }
                catch { }
                // Callers test for this exact text; requestToken in private mode accepts 999 as a
                // known status before parsing.
                return ("<status>999</status>");
            }
            catch (Exception e)
            {
                return ("<status>999</status>");
            }
            #endregion postData
        }
        #region "GetManufacturer"
        /// <summary>
        /// Reads Manufacturer from every Win32_ComputerSystem instance, keeping the last one; no
        /// instance gives "", and any WMI error or null property gives "unknow".
        /// </summary>
        internal static string GetManufacturer()
        {
            try
            {
                string strManufacturer = "";
                if (strManufacturer == "")
                {
                    ManagementClass m = new ManagementClass("Win32_ComputerSystem");
                    ManagementObjectCollection moc = m.GetInstances();
                    foreach (ManagementObject mo in moc)
                    {
                        strManufacturer = mo.Properties["Manufacturer"].Value.ToString();
                    }
                    moc = null;
                    m = null;
                }
                return strManufacturer;

            }
            catch
            {
                return "unknow";
            }
            finally
            {

            }
        }
        #endregion
        #region "GetProductName"
        /// <summary>
        /// Reads Model from Win32_ComputerSystem the same way, returning the last instance's value,
        /// "" for none, or "unknow" on error.
        /// </summary>
        internal static string GetProductName()
        {
            try
            {
                string strProductName;

                strProductName = "";
                if (strProductName == "")
                {
                    ManagementClass m = new ManagementClass("Win32_ComputerSystem");
                    ManagementObjectCollection moc = m.GetInstances();
                    foreach (ManagementObject mo in moc)
                    {
                        strProductName = mo.Properties["Model"].Value.ToString();
                    }
                    moc = null;
                    m = null;
                }
                return strProductName;

            }
            catch
            {
                return "unknow";
            }
            finally
            {

            }
        }
        #endregion
        #region "GetMacAddress"
        /// <summary>
        /// Returns the MAC address, with colons removed, of the first network adapter whose
        /// description contains "10/100" or "Ethernet"; "" when none matches and "unknow" on error.
        /// </summary>
        internal static string GetMacAddress()
        {
            try
            {
                string eth0MacAddress;

                eth0MacAddress = "";
                string matchingString;
                ManagementClass m = new ManagementClass("Win32_NetworkAdapter");
                ManagementObjectCollection moc = m.GetInstances();
                foreach (ManagementObject mo in moc)
                {
                    matchingString = mo.Properties["Description"].Value.ToString();
                    // The test is IndexOf > 0, so a description that begins with either text at
                    // index 0 does not match.
                    if ((matchingString.IndexOf("10/100") > 0) || (matchingString.IndexOf("Ethernet") > 0))
                    {
                        eth0MacAddress = mo.Properties["MACAddress"].Value.ToString();
                        // A matching adapter with a null MACAddress throws, and the method returns
                        // "unknow" rather than moving on to later adapters.
                        eth0MacAddress = eth0MacAddress.Replace(":", "");
                        break;
                    }
                }
                moc = null;
                m = null;

                return eth0MacAddress;
            }
            catch
            {
                return "unknow";
            }
            finally
            {

            }
        }
        #endregion
        #region "GetMachineID"
        /// <summary>
        /// Returns IdentifyingNumber from Win32_ComputerSystemProduct, taking the last instance;
        /// "unknow" on any error.
        /// </summary>
        internal static string GetMachineID()
        {
            try
            {
                string stringSystemSerialNumber;
                stringSystemSerialNumber = "";
                ManagementClass m = new ManagementClass("Win32_ComputerSystemProduct");
                ManagementObjectCollection moc = m.GetInstances();
                foreach (ManagementObject mo in moc)
                {
                    stringSystemSerialNumber = mo.Properties["IdentifyingNumber"].Value.ToString();
                }
                moc = null;
                m = null;

                return stringSystemSerialNumber;

            }
            catch
            {
                return "unknow";
            }
            finally
            {

            }
        }
        #endregion
        #region "GetUUID"
        /// <summary>
        /// Returns the Win32_ComputerSystemProduct UUID with the byte pairs of each dash-separated
        /// group reversed, except the last group, which is kept as is.
        /// </summary>
        internal static string GetUUID()
        {
            try
            {
                string stringUUID;
                stringUUID = "";
                ManagementClass m = new ManagementClass("Win32_ComputerSystemProduct");
                ManagementObjectCollection moc = m.GetInstances();
                foreach (ManagementObject mo in moc)
                {
                    stringUUID = mo.Properties["UUID"].Value.ToString();
                }
                string[] UUIDStr = null;

                int i = 0, j = 0;
                // A UUID without dashes splits into one part, the loop below does not run, and the
                // value is returned unchanged.
                UUIDStr = stringUUID.Split('-');
                stringUUID = "";
                i = 0;
                // For "00112233-4455-6677-8899-AABBCCDDEEFF" the first four groups become
                // "33221100", "5544", "7766" and "9988", joined by dashes.
                for (; !(i > UUIDStr.Length - 2); i++)
                {
                    j = 1;
                    for (; !(j > UUIDStr[i].Length / 2); j++)
                    {
                        stringUUID = stringUUID + UUIDStr[i].Substring(UUIDStr[i].Length - j * 2, 2);
                    }
                    stringUUID = stringUUID + "-";
                }
                // The last group is appended unchanged, completing
                // "33221100-5544-7766-9988-AABBCCDDEEFF".
                stringUUID = stringUUID + UUIDStr[UUIDStr.Length - 1];
                moc = null;
                m = null;
                return stringUUID;

            }
            catch
            {
                return "unknow";
            }
            finally
            {

            }
        }
        #endregion
        #region "GetSID"
        /// <summary>
        /// Returns the fixed service id "10001", which selects the password key in requestToken and
        /// is sent as sid in every request cookie.
        /// </summary>
        private string GetSID()
        {
            string S;
            S = "10001";
            // Overwrites stringProgKey with a fixed value on every call; makeAuthorizeString,
            // requestToken and postData all call GetSID, so a key assigned to the field elsewhere
            // is replaced before it is used for signing or sent as progkey.
            stringProgKey = "YOUR_PROGRAM_KEY";
            return S;
        }
        #endregion
    }
}
