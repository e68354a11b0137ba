/*
 * Uploads local files to a web relay over HTTP and keeps per-user progress, transaction and proxy
 * state in the current user's registry. The main path is uploadAFile. It hashes the file with
 * SHA-512 and asks the relay to start an upload with initbinaryupload. It then sends the missing
 * bytes through UploadBinaryFile with resumebinaryupload and closes with finishbinaryupload. In
 * between, the relay's transaction id is stored under a key built from the path and the hash, so
 * an interrupted upload can resume. Every request this class builds carries a proxy read from
 * registry settings, and the XML lookups such as getCurrentFileID go through postData. A 403
 * caught in uploadAFile, postData or UploadFileEx1 runs CallApiStatus2OP, which clears stored
 * credentials and asks the application to exit.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Net;
using System.Collections.Specialized;
using System.Text;
using System.Security.Cryptography;
using System.Runtime.InteropServices;
using Obsaza.Utility;
using System.Xml;
using System.IO.Compression;
using System.Text.RegularExpressions;
using System.Web;

namespace Obsaza.Utility
{
    /// <summary>
    /// Callers fill the public fields before calling an upload method: SURL1 and inlastCommand are
    /// used without null checks. uploadAFile writes hashValue and fileID back into fields, so one
    /// instance carries one upload at a time.
    /// </summary>
    class webUpload
    {
        /// <summary>
        /// The three loggers are static, so each new instance's constructor rebinds them for every
        /// instance; debugLog writes only to log_net_AWS.
        /// </summary>
        private static log4net.ILog log_net_AWS; //For AwsService
        private static log4net.ILog log_net_Sync_A; //For Synclog
        private static log4net.ILog log_net_Backup_A; //For BackupLog
        // File Path
        private static string logpath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + Path.DirectorySeparatorChar + "WebStorage" + Path.DirectorySeparatorChar;
        // Global Values
        public string tokenString;
        /// <summary>
        /// Sent as the multipart filename, cut to 30 characters plus ... for the tray tooltip, and
        /// used in the verbose log lines.
        /// </summary>
        public string fileName = "";
        /// <summary>
        /// Goes to the relay as pa in the init and direct upload requests, and is the folder that
        /// getCurrentFileID searches after a 214 reply.
        /// </summary>
        public string parentFolderID = "";
        /// <summary>
        /// Supplies webRelayURL and infoRelayURL; each WebException caught in this class sets its
        /// inwebRelayURL_lastConnFail flag.
        /// </summary>
        public RalvoRio.Lorravel.ServerURL SURL1;
        /// <summary>
        /// Adds its stored data to every cookie header this class builds, and is handed the URL,
        /// end time, round trip and size of each successful postData and UploadBinaryFile request.
        /// </summary>
        public RalvoRio.Lorravel.LastCommandOP inlastCommand;
        /// <summary>
        /// Set to 100 only in the failure paths of UploadBinaryFile and UploadFileEx.
        /// </summary>
        public int progressValue = 0;
        /// <summary>
        /// URL-encoded into the at parameter of initbinaryupload.
        /// </summary>
        public string attributeString = "";
        /// <summary>
        /// An empty value or system.new means a new file. Any other value adds fi= to
        /// initbinaryupload and makes uploadAFile read latestchecksum. After a 214 reply,
        /// uploadAFile overwrites this field.
        /// </summary>
        public string fileID = "";
        /// <summary>
        /// The file that is actually hashed, measured and sent; originalFilePath is the one that is
        /// watched for deletion and reported in progress.
        /// </summary>
        public string filePath = "";
        /// <summary>
        /// Keys the stored transaction id together with hashValue. If it disappears during a send,
        /// UploadBinaryFile or UploadFileEx returns null.
        /// </summary>
        public string originalFilePath = ""; //For Backup 
        /// <summary>
        /// Names the per-user registry subkeys. When inUserId is set and differs from it, requests
        /// go out with igw=1 and an Authorization header.
        /// </summary>
        public string userID = "";
        /// <summary>
        /// An empty value, or one equal to userID, means the user's own space; otherwise
        /// getCurrentFileID searches this id's space with isshared set.
        /// </summary>
        public string inUserId = "";
        /// <summary>
        /// Sent, URL-encoded, as na in initbinaryupload.
        /// </summary>
        public string base64FileName = "";
        /// <summary>
        /// Appended as sid= to every cookie header.
        /// </summary>
        public string sid = "";
        /// <summary>
        /// Used in three forms: as the HMAC-SHA1 key in makeAuthorizeString, unchanged as the
        /// Authorization header in UploadFileEx1, and encoded by SimpleBase64 in the atrz field of
        /// uploadAFile_Directupload.
        /// </summary>
        public string stringProgKey = "";
        /// <summary>
        /// versionString, stringManufacturer and stringProductName fill the v, EEE_MANU and
        /// EEE_PROD entries of every cookie header.
        /// </summary>
        public string versionString = "";
        public string stringManufacturer = "";
        public string stringProductName = "";
        //Add for inherit old connection bug
        private WebProxy proxy = null;
        /// <summary>
        /// Adds bk=1 to initbinaryupload, also writes progress to OnProcessingBackupFile, and makes
        /// isStopOpNow apply the backup rules instead of the sync rule.
        /// </summary>
        public bool isBackup = false;
        /// <summary>
        /// Compared case-insensitively as a prefix of originalFilePath to decide whether progress
        /// also goes to OnProcessingMySyncFolderFile; an empty value matches every path.
        /// </summary>
        public string mainSyncFolderPath = "";
        public bool isFileDedup = false;
        /// <summary>
        /// Four parallel arrays with room for 100 folders. Only the first specialFolderListCount
        /// entries are read, and UploadBinaryFile uses only the display and local path entries to
        /// find a BIGPACKER folder.
        /// </summary>
        public string[] specialFolderLastChangeSeq = new string[100];
        public string[] specialFolderIDList = new string[100];
        public string[] specialFolderDisplayList = new string[100];
        public string[] specialFolderLocalPathList = new string[100];
        /// <summary>
        /// Must stay at or below 100, the arrays' length, because the progress loop indexes the
        /// arrays up to this count.
        /// </summary>
        public int specialFolderListCount = 0;

        /// <summary>
        /// Epoch base for the whole-second timestamp given to setLastCommandData. Local
        /// DateTime.Now values are subtracted from it without UTC conversion, so local 1970-01-01
        /// 00:01:00 would count as 60.
        /// </summary>
        DateTime unix_start_time = new DateTime(1970, 1, 1);

        /// <summary>
        /// Adds ir=1 to initbinaryupload, unless the inherited-user branch replaces that string
        /// with igw=1.
        /// </summary>
        public bool isLostFile = false;

        public string strWorkID = "";
        /// <summary>
        /// Names the application-data folder that ProductFullName returns; when it is empty, the
        /// built-in default name is used.
        /// </summary>
        public string strProductFullName = "";
        public string strPanelAPFileName = "";
        /// <summary>
        /// When not empty, GetRealProductCurrentUserRegPath inserts it as a subkey level into the
        /// product registry paths.
        /// </summary>
        public string strProductName = "";
        /// <summary>
        /// Chooses which stored credentials CallApiStatus2OP clears before it asks the application
        /// to exit.
        /// </summary>
        public bool PrivateOpenIDLogin = false;
        string ZeroStringSHA512 = "e512";

        /// <summary>
        /// Enables the verbose URL and reply logging. postData sets it when DebugShowAll is 1; once
        /// set, it stays set unless a later read of that value throws.
        /// </summary>
        public bool ShowAllLog = false;
        /// <summary>
        /// Lower-case hex SHA-512 of filePath, 128 characters long, or empty when hashing failed.
        /// It travels as sg and is part of the stored transaction key.
        /// </summary>
        public string hashValue = "";
        /// <summary>
        /// Makes postData ask for a gzip reply through X-Omni-Resp-Encoding; postData still reads a
        /// plain reply when the server sends one.
        /// </summary>
        bool UseGZIP = true;
        /// <summary>
        /// Points log4net's LogPath property at a Logs folder and loads awsservice.config from the
        /// startup folder, so debugLog works from its first call. strProductFullName is still empty
        /// while the constructor runs, so ProductFullName returns its default here and the log
        /// folder does not depend on a product name set afterwards.
        /// </summary>
        public webUpload()
        {
            logpath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + Path.DirectorySeparatorChar + ProductFullName() + Path.DirectorySeparatorChar;
            log4net.GlobalContext.Properties["LogPath"] = logpath + "Logs";
            log4net.Config.XmlConfigurator.Configure(new FileInfo(Application.StartupPath + Path.DirectorySeparatorChar + "awsservice.config"));
            log_net_AWS = log4net.LogManager.GetLogger("AwsService");
            log_net_Sync_A = log4net.LogManager.GetLogger("Synclog");
            log_net_Backup_A = log4net.LogManager.GetLogger("BackupLog");
        }

        /// <summary>
        /// Returns strProductFullName, or the fixed default when it is the empty string; a null
        /// value is returned unchanged because only "" is tested.
        /// </summary>
        string ProductFullName()
        {
            if (strProductFullName == "")
                return "WebStorage";
            else
                return strProductFullName;
        }

        /// <summary>
        /// Rewrites a product registry path so that it sits under the strProductName subkey, and
        /// returns it unchanged when strProductName is empty. A path that already holds the product
        /// subkey is kept as it is. A path holding the lorravel level has that level replaced by
        /// the product name, and any other path gets the name inserted after the root. The tests
        /// and replacements run on the lower-cased path, so rewritten paths come back in lower
        /// case, and strProductName must itself be lower case for the first test to match.
        /// </summary>
        string GetRealProductCurrentUserRegPath(string RegPath)
        {
            string outRegPath = RegPath;
            string OmniRegPath = "software\\obsaza\\omnistore";
            if (strProductName.Length != 0)
            {
                //是剛登入時得用 Omnistore\strProductName的

                if (RegPath.ToLower().IndexOf(OmniRegPath + @"\" + strProductName) >= 0)
                    outRegPath = RegPath;
                else if (RegPath.ToLower().IndexOf(OmniRegPath + @"\lorravel") >= 0)
                    outRegPath = RegPath.ToLower().Replace(OmniRegPath + @"\lorravel", OmniRegPath + @"\" + strProductName);
                else
                    outRegPath = RegPath.ToLower().Replace(OmniRegPath, OmniRegPath + @"\" + strProductName);
            }
            return outRegPath;
        }

        /// <summary>
        /// Opens HKEY_CURRENT_USER\regPath for read and write, creating it when it is missing. On
        /// any exception it logs and returns null, so a caller that uses the key without a null
        /// check throws at that use, inside whatever try block the caller has.
        /// </summary>
        private Microsoft.Win32.RegistryKey Reg_GetCurrentUser(string regPath)
        {

            Microsoft.Win32.RegistryKey reg = null;
            try
            {
                // Named without a trailing '\', as Windows names it: Mono keeps "key\" apart from "key".
                reg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(regPath.TrimEnd('\\'), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree); //CreateSubKey

            }
            catch (Exception e)
            {
                         debugLog("INFO", "Reg_GetCurrentUser1 error:"+ e.Message);
            }

            return reg;
        }

       /// <summary>
       /// Same as the one-argument overload, but the caller picks the permission check; every
       /// caller in this class passes ReadWriteSubTree.
       /// </summary>
       private  Microsoft.Win32.RegistryKey Reg_GetCurrentUser(string regPath, Microsoft.Win32.RegistryKeyPermissionCheck RegistryKeyPermission)
        {

            Microsoft.Win32.RegistryKey reg = null;
            try
            {
                reg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(regPath.TrimEnd('\\'), RegistryKeyPermission);
            }
            catch (Exception e)
            {
                         debugLog("INFO", "Reg_GetCurrentUser2 error:" + e.Message);
            }

            return reg;
        }

        /// <summary>
        /// Sends filePath in one multipart POST to the relay's directupload address, with the token
        /// in the path and the form fields below. Returns the relay's reply text, or an empty
        /// string on failure. Unlike uploadAFile, there is no hashing, no stored transaction and no
        /// resume.
        /// </summary>
        public string uploadAFile_Directupload()
        {
            debugLog("INFO", "uploadAFile_Directupload starts");
            string responseXML = "";

            try
            {

                NameValueCollection querystring = new NameValueCollection();

                // pa carries parentFolderID as given, with no encoding.
                querystring["pa"] = parentFolderID;

                // Only the name of the last folder is sent: for C:\a\b\f.txt, dirname is C:\a\b
                // and then b. A root path makes GetDirectoryName return null, so Substring throws
                // and the catch below returns an empty string.
                string dirname = Path.GetDirectoryName(filePath);
                 dirname = dirname.Substring( dirname.LastIndexOf('\\') + 1);

                // Values are encoded by SimpleBase64 and then URL-encoded, because UploadFileEx1
                // puts each pair both into the URL query and into a form field.
                querystring["d"] = HttpUtility.UrlEncode(SimpleBase64.Encode( dirname));
                querystring["u"] = "";
                // pr is a new GUID on each call, so repeated uploads of the same file send
                // different values.
                querystring["pr"] = HttpUtility.UrlEncode(SimpleBase64.Encode(Guid.NewGuid().ToString()));
                // fi is always system.new here, whatever fileID holds.
                querystring["fi"] = "system.new";

                // Inherited-user case: igw=1 and the encoded stringProgKey go out as fields, and
                // UploadFileEx1 also sends stringProgKey as the Authorization header, since both
                // test the same condition.
                if (inUserId != userID && !string.IsNullOrEmpty(inUserId))
                {
                    debugLog("INFO", "uploadAFile_Directupload sid set:" + !string.IsNullOrEmpty(sid));
                    debugLog("INFO", "uploadAFile_Directupload stringProgKey set:" + !string.IsNullOrEmpty(stringProgKey));
                    querystring["igw"] = "1";
                    querystring["atrz"] = HttpUtility.UrlEncode(SimpleBase64.Encode(stringProgKey));
                }




                // The token is a path segment here, not the tk query parameter used by the binary
                // upload calls.
                string url1 = SURL1.webRelayURL + "/webrelay/directupload/" + tokenString + "/";

                // The empty fileFormName and contenttype make UploadFileEx1 fall back to file and
                // application/octet-stream.
                responseXML = UploadFileEx1(filePath, url1, "", fileName, "", querystring, null);
            }
            catch (Exception e)
            {
                debugLog("ERROR", "uploadAFile_Directupload error:" + e.Message);
            }
            debugLog("INFO", "uploadAFile_Directupload end");
            return responseXML;
        }

        /// <summary>
        /// Posts one file as multipart/form-data and returns the reply body. Each name-value pair
        /// goes both into the URL query and into a form field ahead of the file part. The file is
        /// streamed in blocks of up to 4096 bytes, followed by a closing boundary line.
        /// Content-Length is computed up front from the header bytes, the file length and the
        /// trailer. A WebException flags the relay and, on a 403, runs CallApiStatus2OP; any
        /// failure returns an empty string.
        /// </summary>
        string UploadFileEx1(string uploadfile, string url, string fileFormName, string fileName, string contenttype, NameValueCollection querystring, CookieContainer cookies)
        {

            debugLog("INFO", "UploadFileEx starts");
            try
            {

                if (fileFormName == null || fileFormName.Length == 0)
                {
                    fileFormName = "file";
                }
                if (contenttype == null || contenttype.Length == 0)
                {
                    contenttype = "application/octet-stream";
                }

                // Builds ?k1=v1&k2=v2 with the values inserted as given, so callers encode them
                // first; with no pairs the URL ends in a lone ?.
                String queryString = "?";

                if (querystring != null)
                {
                    foreach (Object okey in querystring.Keys)
                    {
                        String key = (String)okey;
                        if (queryString != "?") queryString += "&";
                        queryString += key + "=" + querystring.Get(key);
                    }
                }



                Uri uri = new Uri(url);
                // Ten dashes plus the current tick count in hex, so the boundary changes on each
                // call.
                string boundary = "----------" + DateTime.Now.Ticks.ToString("x");

                // The query is appended to the URI text; url1 ends in /, so the query follows the
                // token segment.
                HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(uri + queryString);
                // The text starts with Cookie= and is then sent as the value of a Cookie header.
                // Entries are separated by semicolons, and rand= makes each request's value
                // different.
                string cookiestring = "Cookie=OMNISTORE_VER=1_0;";
                cookiestring = inlastCommand.AddLastCommandToHeader(cookiestring);
                cookiestring += ";c=0" + ";v=" + versionString + ";EEE_MANU=" + stringManufacturer + ";EEE_PROD=" + stringProductName + ";OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor) + ";sid=" + sid + ";rand=" + DateTime.Now.Ticks;

                httpWebRequest.Headers.Add("Cookie", cookiestring);

                // Here the raw stringProgKey is the header value, unlike the HMAC signature that
                // makeAuthorizeString builds for the other inherited-user requests.
                if (inUserId != userID && !string.IsNullOrEmpty(inUserId))
                    httpWebRequest.Headers.Add("Authorization", stringProgKey);

                httpWebRequest.ContentType = "multipart/form-data; boundary=" + boundary;
                httpWebRequest.Method = "POST";
                // An infinite timeout lets a slow transfer of a large file run for as long as it
                // takes.
                httpWebRequest.Timeout = System.Threading.Timeout.Infinite;

                int uploadSpeed = 0;
                string useProxy = "";
                string proxyUID = "";
                string proxyPassword = "";
                string proxyUrl = "";
                string proxyPort = "";
                string proxyDomain = "";

                // Proxy settings are string values under the product key. If the key cannot be
                // opened, RegKey is null and the reads below throw into the catch.
                Microsoft.Win32.RegistryKey RegKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"));
                try
                {
                    // A missing UploadSpeedInKbps reads as null, which Convert.ToInt32 turns into
                    // 0. A non-numeric value throws and resets every setting to the fallback.
                    uploadSpeed = System.Convert.ToInt32((string)RegKey.GetValue("UploadSpeedInKbps"));
                    useProxy = (string)RegKey.GetValue("UseProxy");
                    proxyUID = (string)RegKey.GetValue("ProxyUID");
                    proxyPassword = (string)RegKey.GetValue("ProxyPassword");
                    proxyUrl = (string)RegKey.GetValue("ProxyUrl");
                    proxyPort = (string)RegKey.GetValue("ProxyPort");
                }
                catch (Exception e)
                {
                    // On a read failure this method falls back to A, the system proxy; AddProxy,
                    // postData and UploadFileEx fall back to N, no proxy.
                    uploadSpeed = 0;
                    useProxy = "A";
                    proxyUID = "";
                    proxyPassword = "";
                    proxyUrl = "";
                    proxyPort = "";
                }

                if (useProxy == "Y")
                {
                    // Expect100Continue is a process-wide setting, so every later request in the
                    // application also skips the 100-continue wait, not only this one.
                    ServicePointManager.Expect100Continue = false;
                    string proxyStr = "http://" + proxyUrl + ":" + proxyPort + "/";
                    this.proxy = new WebProxy(proxyStr);
                    if (proxyUID.Length > 0)
                    {
                        NetworkCredential nw = new NetworkCredential(proxyUID, proxyPassword);
                        if (proxyDomain.Length > 0)
                        {
                            nw.Domain = proxyDomain;
                        }
                        this.proxy.Credentials = nw;
                    }
                    httpWebRequest.Proxy = this.proxy;

                }
                else if (useProxy == "A")//auto detect
                {
                    // A follows the Windows proxy settings: ProxyEnable must be the DWORD 1, and
                    // the http= entry is taken from ProxyServer. For example,
                    // http=p1:8080;https=p2:8443 gives p1:8080, and a single host:port with no =
                    // is used unchanged. A missing ProxyEnable makes the int cast throw, which
                    // turns the proxy off.
                    int ProxyEnable = 0;
                    string ProxyServer = "";
                    Microsoft.Win32.RegistryKey RegKeyProxy = Reg_GetCurrentUser(@"Software\Microsoft\Windows\CurrentVersion\Internet Settings\");
                    try
                    {
                        ProxyEnable = (int)RegKeyProxy.GetValue("ProxyEnable");
                        ProxyServer = (string)RegKeyProxy.GetValue("ProxyServer");
                        string[] ProxySetting = ProxyServer.Split(';');
                        // When several entries contain http=, the last one wins; https= entries do
                        // not match, because there p is followed by s.
                        for (int j = 0; j < ProxySetting.Length; j++)
                        {
                            if (ProxySetting[j].IndexOf("http=") >= 0)
                            {
                                ProxyServer = ProxySetting[j].Substring(ProxySetting[j].IndexOf("http=") + 5);
                            }
                        }

                    }
                    catch (Exception e)
                    {
                        ProxyEnable = 0;
                        ProxyServer = "";
                    }
                    if (ProxyEnable == 1)
                    {
                        System.Net.ServicePointManager.Expect100Continue = false;
                        this.proxy = new System.Net.WebProxy(ProxyServer);
                        // The system proxy is given the logged-in user's default network
                        // credentials.
                        this.proxy.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials;
                        httpWebRequest.Proxy = this.proxy;
                    }
                    else
                        httpWebRequest.Proxy = null;
                }
                else
                    httpWebRequest.Proxy = null;

                // One form part per pair, in the same order as the query string: the boundary
                // line, a Content-Disposition line naming the key, a blank line, and then the
                // value.
                StringBuilder sb = new StringBuilder();
                if (querystring != null)
                {
                    foreach (Object okey in querystring.Keys)
                    {
                        String key = (String)okey;
                        sb.Append("--");
                        sb.Append(boundary);
                        sb.Append("\r\n");
                        sb.Append("Content-Disposition: form-data; name=\"");
                        sb.Append(key);
                        sb.Append("\"");
                        sb.Append("\r\n\r\n");
                        sb.Append(querystring.Get(key));
                        sb.Append("\r\n");
                    }
                }
                // The file part names fileFormName as the field and fileName as the file, followed
                // by its Content-Type and the blank line that comes before the bytes.
                sb.Append("--");
                sb.Append(boundary);
                sb.Append("\r\n");
                sb.Append("Content-Disposition: form-data; name=\"");
                sb.Append(fileFormName);
                sb.Append("\"; filename=\"");
                sb.Append(fileName);
                sb.Append("\"");
                sb.Append("\r\n");
                sb.Append("Content-Type: ");
                sb.Append(contenttype);
                sb.Append("\r\n");
                sb.Append("\r\n");

                string postHeader = sb.ToString();

                // The part headers are UTF-8, so a non-ASCII fileName counts by its encoded byte
                // length in Content-Length; the trailer is plain ASCII.
                byte[] postHeaderBytes = Encoding.UTF8.GetBytes(postHeader);
                byte[] boundaryBytes = Encoding.ASCII.GetBytes("\r\n--" + boundary + "\r\n");


                FileStream fileStream = null;
                long contentLength = 0;
                byte[] buffer = new byte[0];

                // An empty uploadfile still sends a body: the form fields followed by an empty
                // file part.
                if (String.IsNullOrEmpty(uploadfile))
                {
                    contentLength = postHeaderBytes.Length + boundaryBytes.Length;
                }
                else
                {
                    fileStream = new FileStream(uploadfile, FileMode.Open, FileAccess.Read);
                    contentLength = postHeaderBytes.Length + fileStream.Length + boundaryBytes.Length;
                    // The buffer holds at most 4096 bytes and never more than the file length. A
                    // zero-length file gives a zero-length buffer, so the first Read returns 0 and
                    // no bytes are written.
                    buffer = new byte[(int)Math.Min(4096, fileStream.Length)];
                }

                // ContentLength must equal exactly the bytes written below; a file whose length
                // changes during the send breaks that, and the request fails.
                httpWebRequest.ContentLength = contentLength;

                Stream requestStream = httpWebRequest.GetRequestStream();

                requestStream.Write(postHeaderBytes, 0, postHeaderBytes.Length);
                if (fileStream != null)
                {

                    int bytesRead = 0;
                    int i = 0;
                    int totalLength = 0;
                    int lastLength = 0;
                    while ((bytesRead = fileStream.Read(buffer, 0, buffer.Length)) != 0)
                    {
                        totalLength = totalLength + bytesRead;
                        if (totalLength - lastLength > 102400)
                        {
                            lastLength = totalLength;
                        }

                        requestStream.Write(buffer, 0, bytesRead);
                    }
                }
                requestStream.Write(boundaryBytes, 0, boundaryBytes.Length);

                // GetResponse completes the upload, and an error status from the server comes back
                // as a WebException that is handled below.
                WebResponse webResponse = httpWebRequest.GetResponse();

                Stream stream = webResponse.GetResponseStream();

                StreamReader streamReader = new StreamReader(stream);


                debugLog("INFO", "uploadAFile_Directupload webrequest url"+httpWebRequest.RequestUri.ToString());

                string rstr = streamReader.ReadToEnd();

                debugLog("INFO", "uploadAFile_Directupload rstr len" + rstr.Length);

                if (fileStream != null) fileStream.Close();

                RegKey.Close();
                RegKey = null;

                return rstr;
            }

            catch (WebException we)
            {
                // Any WebException, whether a refused connection, a timeout or an HTTP error,
                // flags the relay before its status is checked.
                SURL1.inwebRelayURL_lastConnFail = true;
                if (we.Status == WebExceptionStatus.ProtocolError)
                {
                    if (we.Response != null)
                    {
                        HttpWebResponse errorResponse = (HttpWebResponse)we.Response;
                        // Only a 403 leads to the logout: CallApiStatus2OP clears stored
                        // credentials and asks the application to exit.
                        if (errorResponse.StatusCode == HttpStatusCode.Forbidden)
                        {
                            CallApiStatus2OP();
                        }
                    }
                }

                return "";
            }
            catch (Exception e)
            {

                debugLog("ERROR", "uploadfileex web error:" + e.Message+"\n"+e.StackTrace);


                return "";
            }

        }

        /// <summary>
        /// Returns the base64 of HMAC-SHA1 over inString, with the key and the text both taken as
        /// ASCII, so a non-ASCII character is hashed as ?. doHMacSH1 differs by using UTF-8 and
        /// URL-encoding the result.
        /// </summary>
        public string HMACSHA1Encode(string key, string inString)
        {
            HMACSHA1 hmacsha1 = new HMACSHA1(Encoding.ASCII.GetBytes(key));
            return Convert.ToBase64String(hmacsha1.ComputeHash(Encoding.ASCII.GetBytes(inString)));
        }

         /// <summary>
         /// Returns the whole number of milliseconds between now and 1970-01-01, with now used as
         /// given, so DateTime.Now gives a local-time count. Example: 1970-01-01 00:00:02.5004
         /// gives 2500.4, which Convert.ToInt64 rounds to 2500.
         /// </summary>
         public static double GetTimestamp(DateTime now)
        {
            double dst = TimeZone.CurrentTimeZone.GetUtcOffset(DateTime.Now).TotalHours;
            DateTime unixStart = new DateTime(1970, 1, 1);
            double elapsedTicks = now.Subtract(unixStart).TotalMilliseconds;
            elapsedTicks = Convert.ToInt64(elapsedTicks);

            return elapsedTicks;
        }

        /// <summary>
        /// Signs input with key using HMAC-SHA1 over UTF-8 bytes, then base64-encodes it and
        /// URL-encodes it with upper-case escapes, so +, / and = in the base64 become %2B, %2F and
        /// %3D.
        /// </summary>
        public static string doHMacSH1(string input, string key)
        {
            string outcome = "";
            byte[] bytes = System.Text.Encoding.UTF8.GetBytes(key);
            using (HMACSHA1 sha = new HMACSHA1(bytes))
            {

                byte[] mySHA1 = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(input));
                string myStr = Convert.ToBase64String(mySHA1);
                outcome = UrlEncodeUpperCase(myStr);
            }
            return outcome;
        }

        /// <summary>
        /// HttpUtility.UrlEncode writes its escapes in lower case and a space as +. This turns
        /// every %xx escape into upper case and leaves + as it is. Example: a=b c/d becomes
        /// a%3db+c%2fd and then a%3Db+c%2Fd.
        /// </summary>
        public static string UrlEncodeUpperCase(string value)
        {
            value = HttpUtility.UrlEncode(value);
            return Regex.Replace(value, "(%[0-9a-f][0-9a-f])", match =>
            {
                var s = match.ToString();
                return s.ToUpper();
            });
        }
        /// <summary>
        /// Builds the Authorization value for inherited-user requests. The millisecond timestamp
        /// also serves as the nonce. The text
        /// nonce=..&amp;signature_method=HMAC-SHA1&amp;timestamp=.. is URL-encoded and signed with
        /// stringProgKey, and the result lists quoted signature_method, timestamp, nonce and
        /// signature pairs. Example: at timestamp 1000, the signed text is
        /// nonce%3D1000%26signature_method%3DHMAC-SHA1%26timestamp%3D1000. A null stringProgKey
        /// makes GetBytes throw.
        /// </summary>
        public string makeAuthorizeString()
        {

           
                string signatureMethod = "HMAC-SHA1";
                string timestamp = Convert.ToString(GetTimestamp(DateTime.Now));
                string nonce = timestamp;
                StringBuilder sb = new StringBuilder();
                sb.Append("nonce=").Append(nonce).Append("&signature_method=").Append(signatureMethod)
                        .Append("&timestamp=").Append(timestamp);
                string basic = UrlEncodeUpperCase(sb.ToString());
                string signature = doHMacSH1(basic, stringProgKey);
                sb = new StringBuilder();
                sb.Append("signature_method=\"").Append(signatureMethod).Append("\",").Append("timestamp=\"")
                        .Append(timestamp).Append("\",").Append("nonce=\"").Append(nonce).Append("\",")
                        .Append("signature=\"").Append(signature).Append("\"");

                return sb.ToString();
            
        }

        /// <summary>
        /// Handles a rejected session. With PrivateOpenIDLogin, it blanks OIDRR and USERPASSWORD on
        /// the product key; otherwise it blanks Token under the user's BackupSetting key. Either
        /// way it then calls Application.Exit, which returns to the caller, so the calling code
        /// keeps running afterwards. The registry writes are not inside a try, so a failed open
        /// throws to the caller and the exit is never reached.
        /// </summary>
        internal void CallApiStatus2OP()
        {
            Microsoft.Win32.RegistryKey Exception;
            if (PrivateOpenIDLogin)
            {
                Exception = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);                    
                Exception.SetValue("OIDRR", "");
                Exception.SetValue("USERPASSWORD", "");
                Exception = null;
                debugLog("Error", "WU CallApiStatus2OP End App1");

                Application.Exit();
            }
            else
            {
                Exception = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                Exception.SetValue("Token", "");
                Exception = null;
                debugLog("Error", "WU CallApiStatus2OP End App2");

                Application.Exit();
            }
        }

        /// <summary>
        /// Blanks OIDRR and USERPASSWORD, sets NeedResetPassword to 1 on the product key, blanks
        /// Token under BackupSetting, and then asks the application to exit. Errors are swallowed
        /// so the exit always runs, but a failure part-way keeps only the writes made before it.
        /// </summary>
        internal void CallApiStatusNeedResetPwd()
        {
            try
            {
                Microsoft.Win32.RegistryKey Exception = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                Exception.SetValue("OIDRR", "");
                Exception.SetValue("USERPASSWORD", "");
                Exception.SetValue("NeedResetPassword", "1");
                Exception = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                Exception.SetValue("Token", "");
                Exception = null;
            }
            catch
            {
            }

            debugLog("Error", "WU CallApiStatusNeedResetPwd End App1");
            Application.Exit();
            
        }

        /// <summary>
        /// Applies the proxy settings to an HttpWebRequest with the same Y and A logic as
        /// UploadFileEx1, except that a failed read of the product key falls back to N, no proxy.
        /// Only the request's Proxy property is set.
        /// </summary>
        public void AddProxy(ref HttpWebRequest wc)
        {
            Microsoft.Win32.RegistryKey RegKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"));

            string ProxyUID = "";
            string ProxyPassword = "";
            string ProxyURL = "";
            string ProxyPort = "";
            string RegDomain = "";

            int uploadSpeed = 0;
            string useProxy = "";  

            try
            {
                uploadSpeed = System.Convert.ToInt32((string)RegKey.GetValue("UploadSpeedInKbps"));
                useProxy = (string)RegKey.GetValue("UseProxy");
                ProxyUID = (string)RegKey.GetValue("ProxyUID");
                ProxyPassword = (string)RegKey.GetValue("ProxyPassword");
                ProxyURL = (string)RegKey.GetValue("ProxyUrl");
                ProxyPort = (string)RegKey.GetValue("ProxyPort");
            }
            catch (Exception e)
            {
                uploadSpeed = 0;
                useProxy = "N";
                ProxyUID = "";
                ProxyPassword = "";
                ProxyURL = "";
                ProxyPort = "";
            }
            // Each Y or A result is also stored in the proxy field, replacing whatever an earlier
            // call left there.
            if (useProxy == "Y")
            {
                ServicePointManager.Expect100Continue = false;
                string proxyStr = "http://" + ProxyURL + ":" + ProxyPort + "/";
                this.proxy = new WebProxy(proxyStr);
                if (ProxyUID.Length > 0)
                {
                    NetworkCredential nw = new NetworkCredential(ProxyUID, ProxyPassword);
                    if (RegDomain.Length > 0)
                    {
                        nw.Domain = RegDomain;
                    }
                    this.proxy.Credentials = nw;
                }
                wc.Proxy = this.proxy;

            }
            else if (useProxy == "A")//auto detect
            {
                int ProxyEnable1 = 0;
                string ProxyServer1 = "";
                Microsoft.Win32.RegistryKey RegKeyProxy = Reg_GetCurrentUser(@"Software\Microsoft\Windows\CurrentVersion\Internet Settings\");
                try
                {
                    ProxyEnable1 = (int)RegKeyProxy.GetValue("ProxyEnable");
                    ProxyServer1 = (string)RegKeyProxy.GetValue("ProxyServer");
                    string[] ProxySetting = ProxyServer1.Split(';');
                    for (int i = 0; i < ProxySetting.Length; i++)
                    {
                        if (ProxySetting[i].IndexOf("http=") >= 0)
                        {
                            ProxyServer1 = ProxySetting[i].Substring(ProxySetting[i].IndexOf("http=") + 5);
                        }
                    }

                }
                catch (Exception e)
                {
                    ProxyEnable1 = 0;
                    ProxyServer1 = "";
                }
                if (ProxyEnable1 == 1)
                {
                    System.Net.ServicePointManager.Expect100Continue = false;
                    this.proxy = new System.Net.WebProxy(ProxyServer1);
                    this.proxy.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials;
                    wc.Proxy = this.proxy;
                }
                else
                    wc.Proxy = null;
            }
            else
                wc.Proxy = null;
        }

        /// <summary>
        /// The WebClient overload, with the same logic as the HttpWebRequest one. uploadAFile calls
        /// it again before the finish request, so a proxy change made during the transfer takes
        /// effect there.
        /// </summary>
        public void AddProxy(ref WebClient wc)
        {
            Microsoft.Win32.RegistryKey RegKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"));

            string ProxyUID = "";
            string ProxyPassword = "";
            string ProxyURL = "";
            string ProxyPort = "";
            string RegDomain = "";

            int uploadSpeed = 0;
            string useProxy = "";

            try
            {
                uploadSpeed = System.Convert.ToInt32((string)RegKey.GetValue("UploadSpeedInKbps"));
                useProxy = (string)RegKey.GetValue("UseProxy");
                ProxyUID = (string)RegKey.GetValue("ProxyUID");
                ProxyPassword = (string)RegKey.GetValue("ProxyPassword");
                ProxyURL = (string)RegKey.GetValue("ProxyUrl");
                ProxyPort = (string)RegKey.GetValue("ProxyPort");
            }
            catch (Exception e)
            {
                uploadSpeed = 0;
                useProxy = "N";
                ProxyUID = "";
                ProxyPassword = "";
                ProxyURL = "";
                ProxyPort = "";
            }
            if (useProxy == "Y")
            {
                ServicePointManager.Expect100Continue = false;
                string proxyStr = "http://" + ProxyURL + ":" + ProxyPort + "/";
                this.proxy = new WebProxy(proxyStr);
                if (ProxyUID.Length > 0)
                {
                    NetworkCredential nw = new NetworkCredential(ProxyUID, ProxyPassword);
                    if (RegDomain.Length > 0)
                    {
                        nw.Domain = RegDomain;
                    }
                    this.proxy.Credentials = nw;
                }
                wc.Proxy = this.proxy;

            }
            else if (useProxy == "A")//auto detect
            {
                int ProxyEnable1 = 0;
                string ProxyServer1 = "";
                Microsoft.Win32.RegistryKey RegKeyProxy = Reg_GetCurrentUser(@"Software\Microsoft\Windows\CurrentVersion\Internet Settings\");
                try
                {
                    ProxyEnable1 = (int)RegKeyProxy.GetValue("ProxyEnable");
                    ProxyServer1 = (string)RegKeyProxy.GetValue("ProxyServer");
                    string[] ProxySetting = ProxyServer1.Split(';');
                    for (int i = 0; i < ProxySetting.Length; i++)
                    {
                        if (ProxySetting[i].IndexOf("http=") >= 0)
                        {
                            ProxyServer1 = ProxySetting[i].Substring(ProxySetting[i].IndexOf("http=") + 5);
                        }
                    }

                }
                catch (Exception e)
                {
                    ProxyEnable1 = 0;
                    ProxyServer1 = "";
                }
                if (ProxyEnable1 == 1)
                {
                    System.Net.ServicePointManager.Expect100Continue = false;
                    this.proxy = new System.Net.WebProxy(ProxyServer1);
                    this.proxy.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials;
                    wc.Proxy = this.proxy;
                }
                else
                    wc.Proxy = null;
            }
            else
                wc.Proxy = null;
        }

        /// <summary>
        /// Runs the resumable upload and returns the relay's XML, or
        /// &lt;status&gt;999&lt;/status&gt; on a local failure. It marks indexing, hashes filePath,
        /// looks up a stored transaction, calls initbinaryupload, sends the missing bytes with
        /// UploadBinaryFile, and calls finishbinaryupload. A fileid in the init reply returns a
        /// made-up finish reply without sending any bytes. The transaction id is saved after init
        /// and deleted after a successful finish or a failed init, so an interruption in between
        /// lets the next call resume from the relay's offset.
        /// </summary>
        public string uploadAFile()
        {
            

            // Set when hashing fails with a message containing FIPS; the upload then continues
            // with an empty hash, and the finish request omits efu=1.
            bool bFIPSError =false;
            WebClient wc;


            try
            {

                debugLog("INFO", "upload a file start:" + originalFilePath);
                debugLog("INFO", "upload a file ShowAllLog:" + ShowAllLog);

                string clientResponseXML = "";
                string newFileResponseXML = "";
                string transactionID = "";
                string fileIDre = "";

                long newOffset = 0;
                string checksumdata = "";

                XmlDocument myXmlDocument = new XmlDocument();

                updateIndexingStatus("1");

                // FileMode.Open with the default read-write access, so the file must exist and be
                // writable. Otherwise the constructor throws outside the hashing try and the outer
                // catch returns 999, leaving Indexing at 1.
                FileStream fStream = new FileStream(filePath, FileMode.Open);

                DateTime s1 = DateTime.Now;
                try
                {
                    byte[] SHA512Value;
                    System.Security.Cryptography.SHA512 SHA512 = new System.Security.Cryptography.SHA512Managed();



                    // ComputeHash reads the stream from its current position, here the start, to
                    // the end.
                    SHA512Value = SHA512.ComputeHash(fStream);

                    // Each byte becomes two lower-case hex digits: 0A FF gives 0aff, so the
                    // 64-byte digest gives 128 characters.
                    hashValue = BitConverter.ToString(SHA512Value).Replace("-", "").ToLower();

                }
                catch (Exception e)
                {
                    // The text must contain FIPS with a space on each side, at an index above 0.
                    // Any other hashing error leaves bFIPSError false, and the check below returns
                    // 999.
                    if (e.Message.IndexOf(" FIPS ") > 0)
                    {
                         bFIPSError = true;
                         debugLog("INFO", "SHA512 Error FIPS - Pass checksum check!");
                    }
                  
                    hashValue = "";
                    debugLog("INFO", "SHA512 Error So Pass SHA512:" + e.Message);
                }

                // Indexing is reset before the result is checked, so the 999 return below leaves
                // it at 0.
                updateIndexingStatus("0");

                fStream.Close();

                DateTime s2 = DateTime.Now;

                // An empty hash is only allowed to continue on the FIPS path.
                if (string.IsNullOrEmpty(hashValue))
                {
                    if (!bFIPSError)
                    {
                        debugLog("ERROR", "Not FIPS but checksum is null! sec:" + new TimeSpan(s2.Ticks - s1.Ticks).TotalSeconds);
                        return "<status>999</status>";
                    }
                }

                // getTransID returns empty when nothing is stored; a stored id is sent as tx so
                // that the relay can continue that transfer.
                transactionID = getTransID(originalFilePath, hashValue);
                debugLog("INFO", "got transaction ID:" + transactionID);


                // One WebClient serves both init and finish, with its headers rebuilt before
                // finish; the resume step uses its own HttpWebRequest.
                wc = new WebClient();
                AddProxy(ref wc);

                string specialFileID = "";
                if (fileID != "" && fileID != "system.new")
                    specialFileID = "&fi=" + fileID;

                string specialTranID = "";
                if (transactionID != "")
                    specialTranID = "&tx=" + transactionID;

                string isBackupString = "";
                if (isBackup == true)
                    isBackupString = "&bk=1";

                string isLostFileString = "";
                if (isLostFile == true)
                {
                    debugLog("INFO", "L files:" + fileID);
                    isLostFileString = "&ir=1";
                }

                // For an inherited user, the Authorization header is the HMAC signature from
                // makeAuthorizeString, and isLostFileString becomes &igw=1, so ir=1 is not sent in
                // that case.
                if (inUserId != userID && !string.IsNullOrEmpty(inUserId))
                {
                    isLostFileString = "&igw=1";
                    string authorizeString = makeAuthorizeString();
                    wc.Headers.Add("Authorization", authorizeString);
                }

                // Same cookie layout as the other requests; OS_VER is the major and minor version
                // separated by a space, for example 6 1.
                string cookiestring = "Cookie=OMNISTORE_VER=1_0;";
                cookiestring = inlastCommand.AddLastCommandToHeader(cookiestring);
                cookiestring += ";c=0" + ";v=" + versionString + ";EEE_MANU=" + stringManufacturer + ";EEE_PROD=" + stringProductName + ";OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " +
                        Convert.ToString(Environment.OSVersion.Version.Minor) + ";sid=" + sid + ";rand=" + DateTime.Now.Ticks;
                wc.Headers.Add("Cookie", cookiestring);

                string strWebURL;

                //Get upload file International id
                if (ShowAllLog) debugLog("INFO", "Upload File Start !! - " + fileName);

                // Query order: tk, then na and at URL-encoded, fs as the byte size of filePath,
                // pa, sg as the hex hash, and then the optional fi, bk, tx and ir or igw parts.
                // tokenString and parentFolderID are inserted without encoding.
                strWebURL = this.SURL1.webRelayURL+"/webrelay/initbinaryupload/?tk=" + tokenString + "&na=" + HttpUtility.UrlEncode(base64FileName) + "&at=" + HttpUtility.UrlEncode(attributeString) + "&fs=" + Convert.ToString(getFileSize(filePath)) + "&pa=" + parentFolderID + "&sg=" + hashValue + specialFileID + isBackupString + specialTranID + isLostFileString;
                if (ShowAllLog)
                debugLog("INFO", "Upload File Url - " + strWebURL);

                // A failed call leaves clientResponseXML empty; LoadXml then throws and is logged,
                // and the status test below deletes the stored transaction and returns that empty
                // string.
                try
                {
                    clientResponseXML = wc.DownloadString(strWebURL);
                }
                catch (WebException webEx)
                {
                    SURL1.inwebRelayURL_lastConnFail = true;
                    if (webEx.Status == WebExceptionStatus.ProtocolError)
                    {
                        if (webEx.Response != null)
                        {
                            HttpWebResponse errorResponse = (HttpWebResponse)webEx.Response;
                            if (errorResponse.StatusCode == HttpStatusCode.Forbidden)
                            {
                                CallApiStatus2OP();
                            }
                        }
                    }
                }

                if (ShowAllLog)
                debugLog("INFO", "Upload File initbinaryupload send 1:" + clientResponseXML);

                try
                {
                    myXmlDocument.LoadXml(clientResponseXML);
                }
                catch (Exception e44)
                {
                    debugLog("INFO", "initbinaryupload load xml error");
                }
                // A 214 reply makes the code look up the file's current id in the parent folder
                // and repeat init once; only the fi part of the URL can change.
                if (clientResponseXML.IndexOf("<status>214</status>") != -1)
                {
                    // fileID is overwritten here and stays changed for the rest of this call and
                    // for later calls on this instance.
                    fileID = getCurrentFileID(parentFolderID, fileName);
                    if (fileID != "" && fileID != "system.new")
                        specialFileID = "&fi=" + fileID;
                    strWebURL = this.SURL1.webRelayURL + "/webrelay/initbinaryupload/?tk=" + tokenString + "&na=" + HttpUtility.UrlEncode(base64FileName) + "&at=" + HttpUtility.UrlEncode(attributeString) + "&fs=" + Convert.ToString(getFileSize(filePath)) + "&pa=" + parentFolderID + "&sg=" + hashValue + specialFileID + isBackupString + specialTranID + isLostFileString;
                    if (ShowAllLog) debugLog("INFO", "Upload File initbinaryupload url:" + strWebURL);

                    try
                    {
                        clientResponseXML = wc.DownloadString(strWebURL);
                    }
                    catch (WebException webEx)
                    {
                        SURL1.inwebRelayURL_lastConnFail = true;
                        if (webEx.Status == WebExceptionStatus.ProtocolError)
                        {
                            if (webEx.Response != null)
                            {
                                HttpWebResponse errorResponse = (HttpWebResponse)webEx.Response;
                                if (errorResponse.StatusCode == HttpStatusCode.Forbidden)
                                {
                                    CallApiStatus2OP();
                                }
                            }
                        }
                    }

                    try
                    {
                        myXmlDocument.LoadXml(clientResponseXML);
                    }
                    catch (Exception e44)
                    {
                        debugLog("INFO", "initbinaryupload load xml error");
                    }
                    if (ShowAllLog)
                        debugLog("INFO", "Upload File initbinaryupload send 2:" + clientResponseXML);
                }

                // Any reply without <status>0</status> ends the call: the stored transaction is
                // deleted, and the raw reply is returned, so a second 214 reaches the caller as it
                // is.
                if (clientResponseXML.IndexOf("<status>0</status>") == -1)
                {
                    if (ShowAllLog)
                        debugLog("ERROR", "initbinaryupload error:" + clientResponseXML);
                    setTransID(originalFilePath, hashValue, "");
                    wc = null;
                    if (ShowAllLog) debugLog("INFO", "Upload File initbinaryupload Fail - " + fileName);

                    return clientResponseXML;
                }
                debugLog("INFO", "init ok");
                // The reply is expected to have initbinaryupload as its root; SelectNodes on the
                // document matches only that root element.
                XmlNodeList nlist = myXmlDocument.SelectNodes("initbinaryupload");

                try
                {
                    // A missing fileid element throws, which leaves fileIDre empty and means the
                    // bytes must be sent.
                    fileIDre = nlist.Item(0).SelectNodes("fileid").Item(0).InnerText;
                }
                catch
                {
                    fileIDre = "";
                }

                if (fileIDre != "")
                {
                    debugLog("INFO", "file dedup");

                    // The made-up reply has the same shape as a successful finishbinaryupload
                    // reply, so the caller handles both in the same way.
                    clientResponseXML = "<finishbinaryupload><status>0</status><fileid>" + fileIDre + "</fileid></finishbinaryupload>";
                    wc = null;
                    if (ShowAllLog) debugLog("INFO", "Upload File dedup !! - " + fileName);
                    return clientResponseXML;
                }


                try
                {
                    // offset is the number of bytes the relay already holds; a missing or
                    // unparsable value means 0, start from the beginning.
                    newOffset = System.Convert.ToInt64(nlist.Item(0).SelectNodes("offset").Item(0).InnerText);
                }
                catch
                {
                    newOffset = 0;
                }
                // transid is required here: if it is missing, the NullReferenceException goes to
                // the outer catch and 999 is returned.
                newFileResponseXML = nlist.Item(0).SelectNodes("transid").Item(0).InnerText;
                if (fileID != "" && fileID != "system.new")
                {
                    try
                    {
                        // Read only for an existing file, and sent back as lsg in the finish
                        // request.
                        checksumdata = nlist.Item(0).SelectNodes("latestchecksum").Item(0).InnerText;
                    }
                    catch
                    {
                        checksumdata = "";
                    }
                }

                // Saved before any bytes are sent, so an interrupted transfer can resume with this
                // id on the next call.
                setTransID(originalFilePath, hashValue, newFileResponseXML);
                debugLog("INFO", "set transaction ok");

                string isForInheritUser = "";
                if (inUserId != userID && !string.IsNullOrEmpty(inUserId))
                {
                    isForInheritUser = "&igw=1";
                }
                else
                {
                    isForInheritUser = "";
                }

                // Example: with a length of 10000 and an offset of 4000, bytes 4000 to 9999 are
                // sent; an offset of 10000 skips the send and goes straight to finish. An offset
                // of 0 always sends, even for an empty file.
                long curFileLen=getFileSize(filePath);

                if ( (newOffset == 0 )|| ( curFileLen > newOffset) )
                {
                    if (ShowAllLog) debugLog("INFO", "Upload File send data start - " + fileName);

                    try
                    {
                        string resumebinaryuploadUrl = "";

                        resumebinaryuploadUrl = this.SURL1.webRelayURL + "/webrelay/resumebinaryupload/?tk=" + tokenString + "&tx=" + newFileResponseXML + isForInheritUser;
                        if (ShowAllLog)
                        debugLog("INFO", "Upload File resumebinaryuploadUrl - " + resumebinaryuploadUrl);

                        // UploadBinaryFile returns null when originalFilePath vanishes
                        // mid-transfer, an empty string on a cancel, short send or error, and
                        // otherwise the relay's reply.
                        clientResponseXML = UploadBinaryFile(filePath, resumebinaryuploadUrl, newOffset, curFileLen);
                        if (ShowAllLog)
                        debugLog("INFO", "Upload File resumebinaryupload responseXML - " + clientResponseXML);

                    }
                    catch (WebException webEx)
                    {
                        SURL1.inwebRelayURL_lastConnFail = true;
                        if (webEx.Status == WebExceptionStatus.ProtocolError)
                        {
                            if (webEx.Response != null)
                            {
                                HttpWebResponse errorResponse = (HttpWebResponse)webEx.Response;
                                if (errorResponse.StatusCode == HttpStatusCode.Forbidden)
                                {
                                    CallApiStatus2OP();
                                }
                            }
                        }
                    }

                    if (ShowAllLog) debugLog("INFO", "Upload File send data End - " + fileName);

                    // null and blank replies both become 999 and leave the stored transaction in
                    // place, so the next try resumes.
                    if (clientResponseXML == null)
                    {
                        wc = null;
                        if (ShowAllLog) debugLog("INFO", "Upload File fail no responseXML !! - " + fileName);
                        return "<status>999</status>";
                    }

                    if (clientResponseXML.Trim() == "")
                    {
                        wc = null;
                        if (ShowAllLog) debugLog("INFO", "Upload File fail no response !! - " + fileName);
                        return "<status>999</status>";
                    }

                    // Status 220 deletes the stored transaction so the next try starts a new one;
                    // any other non-zero status keeps it.
                    if (clientResponseXML.IndexOf("<status>0</status>") == -1)
                    {
                        if (clientResponseXML.IndexOf("<status>220</status>") != -1)
                        {
                            setTransID(originalFilePath, hashValue, "");
                        }

                        debugLog("ERROR", "resumebinaryupload error:" + clientResponseXML);
                        wc = null;
                        if (ShowAllLog)
                            debugLog("INFO", "Upload File fail status not 0 !! - " + fileName);

                        return "<status>999</status>";
                    }
                }
                debugLog("INFO", "resume ok");
                string specialChecksumData = "";
                if (fileID != "" && fileID != "system.new")
                    specialChecksumData = "&lsg=" + checksumdata;
                // Headers are cleared and rebuilt so that the finish request carries a fresh rand
                // value and the latest last-command data.
                wc.Headers.Clear();

                if (inUserId != userID && !string.IsNullOrEmpty(inUserId))
                {
                    isLostFileString = "&igw=1";
                    string authorizeString = makeAuthorizeString();
                    wc.Headers.Add("Authorization", authorizeString);
                }
                cookiestring = "Cookie=OMNISTORE_VER=1_0;";
                cookiestring = inlastCommand.AddLastCommandToHeader(cookiestring);
                cookiestring += ";c=0" + ";v=" + versionString + ";EEE_MANU=" + stringManufacturer + ";EEE_PROD=" + stringProductName + ";OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " +
                        Convert.ToString(Environment.OSVersion.Version.Minor) + ";sid=" + sid + ";rand=" + DateTime.Now.Ticks;
                wc.Headers.Add("Cookie", cookiestring);

                try
                {
                    string finishbinaryuploadUrl = "";
                    // efu=1 is sent only when a hash was computed; on the FIPS path the finish
                    // request goes without it.
                    if (!bFIPSError)
                    {
                        finishbinaryuploadUrl = this.SURL1.webRelayURL + "/webrelay/finishbinaryupload/?efu=1&tk=" + tokenString + "&tx=" + newFileResponseXML + specialChecksumData + isForInheritUser;
                    }
                    else
                    {
                        finishbinaryuploadUrl = this.SURL1.webRelayURL + "/webrelay/finishbinaryupload/?tk=" + tokenString + "&tx=" + newFileResponseXML + specialChecksumData + isForInheritUser;
                    }


                    if (ShowAllLog)
                        debugLog("INFO", "Upload File finishbinaryuploadUrl - " + finishbinaryuploadUrl);

                    // The proxy settings are read again before the finish request.
                    AddProxy(ref wc);

                    clientResponseXML = wc.DownloadString(finishbinaryuploadUrl);

                    if (ShowAllLog) debugLog("INFO", "Upload File finishbinaryupload responseXML - " + clientResponseXML);

                }
                catch (WebException webEx)
                {
                    // The earlier reply is no answer to the finish: "" goes back, the saved
                    // transaction is kept and the caller sends the file again.
                    clientResponseXML = "";
                    SURL1.inwebRelayURL_lastConnFail = true;
                    if (webEx.Status == WebExceptionStatus.ProtocolError)
                    {
                        if (webEx.Response != null)
                        {
                            HttpWebResponse errorResponse = (HttpWebResponse)webEx.Response;
                            if (errorResponse.StatusCode == HttpStatusCode.Forbidden)
                            {
                                CallApiStatus2OP();
                            }
                        }
                    }
                }

                // Only a successful finish deletes the stored transaction.
                if (clientResponseXML.IndexOf("<status>0</status>") != -1)
                {

                    debugLog("INFO", "finish ok");
                    setTransID(originalFilePath, hashValue, "");
                }
                else
                {
                    debugLog("ERROR", "finish error:" + clientResponseXML);
                }
                wc = null;
                if (ShowAllLog) debugLog("INFO", "Upload File End !! - " + fileName);
                return clientResponseXML;
            }
            catch (Exception e)
            {
                // Any error not handled above, such as a missing transid or a file that cannot be
                // opened, becomes 999.
                debugLog("ERROR", "UploadAFile Error!" + e.Message+"\n"+e.StackTrace);
                wc = null;
                return "<status>999</status>";
            }
        }

        /**getCurrentFileID - get a fileID from infobox server by using currentFileName & currentfolderID**/
        public string getCurrentFileID(string currentFolderID, string currentFileName)
        {

            // Looks up a file by name in a folder through the info relay's propfind and returns
            // its id. An empty string means not found, no token, a logout or a failed status, and
            // NETWORK_ERROR means postData failed. The scrip field is always system.new, because
            // fileIDRe is still empty when it is tested.
            string fileIDRe = "";
            string inputData = "", outputData = "";
            // Without a token no request is made; this also holds after a status 2 or 20 reply has
            // cleared tokenString.
            if (tokenString == "")
                return "";
            else
            {
                if (fileIDRe == "")
                    fileIDRe = "system.new";

                XmlDocument myXmlDocument = new XmlDocument();
                XmlNodeList nlist;
                string statusValue;

                // Own space: the search runs as userID. Inherited user: it searches inUserId's
                // space with isshared set to 1, signed through postData's isgroupaware flag.
                if ( ( string.IsNullOrEmpty( inUserId) ) ||(inUserId==userID))
                {
                    // The name is encoded by SimpleBase64 inside the XML; the token, user id and
                    // parent id go in as plain text.
                    inputData = "<propfind><token>" + tokenString + "</token><scrip>" + fileIDRe + "</scrip><userid>" + userID + "</userid><parent>" + currentFolderID + "</parent><find>" + SimpleBase64.Encode(currentFileName) + "</find><type>system.file</type></propfind>";
                    outputData = postData(SURL1.infoRelayURL + "/find/propfind/", inputData);
                }
                else
                {
                    inputData = "<propfind><token>" + tokenString + "</token><scrip>" + fileIDRe + "</scrip><userid>" + inUserId + "</userid><parent>" + currentFolderID + "</parent><find>" + SimpleBase64.Encode(currentFileName) + "</find><type>system.file</type><isshared>1</isshared></propfind>";
                    outputData = postData(SURL1.infoRelayURL + "/find/propfind/", inputData,true);
                }

                

                // Statuses are found by plain text search, in this order: 2 logs out, 20 asks for
                // a password reset, 999 is a network error, and anything without 0 is a miss. The
                // closing tag keeps <status>2</status> from matching 20.
                if (outputData.IndexOf("<status>2</status>") != -1)
                {

                    CallApiStatus2OP();

                    // Cleared after CallApiStatus2OP returns, so later calls on this instance
                    // return empty without sending a request.
                    tokenString = "";
                    myXmlDocument = null;
                    return "";
                }
                else if (outputData.IndexOf("<status>20</status>") != -1)
                {
                    tokenString = "";
                    myXmlDocument = null;

                    debugLog("ERROR", "webupload propfind: status 20");
                    CallApiStatusNeedResetPwd();
                    
                    return "";
                  
                }
                else if (outputData.IndexOf("<status>999</status>") != -1)
                {
                    myXmlDocument = null;
                    return "NETWORK_ERROR";
                }
                else if (outputData.IndexOf("<status>0</status>") == -1)
                {
                    myXmlDocument = null;
                    return "";
                }
                else
                {
                    try
                    {
                        if (string.IsNullOrEmpty(outputData))
                        {
                            debugLog("ERROR", "getCurrentFileID propfind return null");
                            return "";
                        }
                        myXmlDocument.LoadXml(outputData);
                        nlist = myXmlDocument.SelectNodes("propfind");
                        statusValue = nlist.Item(0).SelectNodes("type").Item(0).InnerText;
                        // Any type other than system.notfund counts as found, and its id element
                        // is returned; a missing id throws into the catch and gives empty.
                        if (statusValue != "system.notfund")
                        {
                            fileIDRe = nlist.Item(0).SelectNodes("id").Item(0).InnerText;
                        }
                        else
                        {
                            fileIDRe = "";
                        }
                        return fileIDRe;
                    }
                    catch
                    {
                        debugLog("ERROR", "getCurrentFileID: Invalid XML.");
                        return "";
                    }
                }
            }
        }

        /// <summary>
        /// Writes Indexing under OnProcessingUploadFile, and also under OnProcessingBackupFile for
        /// a backup, or under OnProcessingMySyncFolderFile for a file under mainSyncFolderPath.
        /// Registry failures are not caught here and reach uploadAFile's outer catch.
        /// </summary>
        private void updateIndexingStatus(string status)
        {
            updateOnProcessingFileValue("OnProcessingUploadFile", "Indexing", status);

            String smsg = fileName;
            if (smsg.Length > 30)
            {
                smsg = smsg.Substring(0, 30) + "...";
            }
            if (isBackup)
            {
                updateOnProcessingFileValue("OnProcessingBackupFile", "Indexing", status);
            }
            else
            {
                if (originalFilePath.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                {
                    updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Indexing", status);
                }
            }
        }

        /// <summary>
        /// True only when HCLA is the string 1; a missing value or any failure gives false. When it
        /// is true, postData and UploadBinaryFile skip their speed limit, and UploadBinaryFile asks
        /// it once per block while a limit is set.
        /// </summary>
        public bool HomeCloud_isLocalAccess()
        {
            try
            {
                Microsoft.Win32.RegistryKey RegKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"));
                if ((string)RegKey.GetValue("HCLA") == "1")
                    return true;
                else
                    return false;
            }
            catch
            { return false; }
        }


        /// <summary>
        /// Posts without the signed Authorization header.
        /// </summary>
        public string postData(string rUrl, string dataStr)
        {
            return postData(rUrl, dataStr, false);
        }

        /// <summary>
        /// Sends dataStr to rUrl and returns the reply text, or &lt;status&gt;999&lt;/status&gt; on
        /// any failure. It stamps SystemTrayStatus, reads the proxy, speed and DebugShowAll
        /// settings, asks for gzip, signs the request when isgroupaware is set, throttles the body
        /// when a speed limit applies, and afterwards records timing in inlastCommand and the
        /// outcome in LCTWS.
        /// </summary>
        public string postData(string rUrl, string dataStr, bool isgroupaware)
        {
            

            string outputXML = dataStr;
            string inputXML = "";

            try
            {
                
                System.Net.WebRequest myRequest = System.Net.WebRequest.Create(rUrl);


                if (dataStr.Length > 0)
                {
                    myRequest.Method = "POST";
                }
                else
                {
                    myRequest.Method = "GET";
                }

                /* ADD Proxy & Speed Limit if any */
                int uploadSpeed = 0;
                string useProxy = "";
                string proxyUID = "";
                string proxyPassword = "";
                string proxyUrl = "";
                string proxyPort = "";
                string proxyDomain = "";

                 DateTime transBegin;
                DateTime transEnd;
                 Microsoft.Win32.RegistryKey RegKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"));
                
                // The timestamp is not zero-padded, so 9:07:04 is written as 9:7:4; browse,
                // getallchangeseq and propfind requests leave it untouched.
                if ((!rUrl.Contains("/browse")) && (!rUrl.Contains("/getallchangeseq")) && (!rUrl.Contains("/propfind")))  // We don't need heart beat callings.
                    RegKey.SetValue("SystemTrayStatus", System.DateTime.Now.Year + "/" + System.DateTime.Now.Month + "/" + System.DateTime.Now.Day + " " + System.DateTime.Now.Hour + ":" + System.DateTime.Now.Minute + ":" + System.DateTime.Now.Second);
                try
                {
                    uploadSpeed = System.Convert.ToInt32((string)RegKey.GetValue("UploadSpeedInKbps"));
                    useProxy = (string)RegKey.GetValue("UseProxy");
                    proxyUID = (string)RegKey.GetValue("ProxyUID");
                    proxyPassword = (string)RegKey.GetValue("ProxyPassword");
                    proxyUrl = (string)RegKey.GetValue("ProxyUrl");
                    proxyPort = (string)RegKey.GetValue("ProxyPort");
                }
                catch (Exception e)
                {
                    uploadSpeed = 0;
                    useProxy = "N";
                    proxyUID = "";
                    proxyPassword = "";
                    proxyUrl = "";
                    proxyPort = "";
                    debugLog("Error", "postData: Read proxy setting failed.");
                }

                try
                {
                    // Read on every call; a value of 1 sets ShowAllLog for this call and for later
                    // calls on the instance.
                    if ((string)RegKey.GetValue("DebugShowAll") == "1")
                        ShowAllLog = true;
                }
                catch (Exception e)
                {
                    ShowAllLog = false;
                }
                
                // The key is closed before the request; the LCTWS writes further down open new
                // keys of their own.
                RegKey.Close();
                RegKey = null;
                if (useProxy == "Y")
                {
                    System.Net.ServicePointManager.Expect100Continue = false;
                    string proxyStr = "http://" + proxyUrl + ":" + proxyPort + "/";
                    // A local proxy object; postData never touches the proxy field.
                    System.Net.WebProxy proxy = new System.Net.WebProxy(proxyStr);

                    if (proxyUID.Length > 0)
                    {
                        System.Net.NetworkCredential nw = new System.Net.NetworkCredential(proxyUID, proxyPassword);
                        if (proxyDomain.Length > 0)
                        {
                            nw.Domain = proxyDomain;
                        }
                        proxy.Credentials = nw;
                    }
                    myRequest.Proxy = proxy;
                }
                else if (useProxy == "A")//auto detect
                {
                    int ProxyEnable = 0;
                    string ProxyServer = "";
                    Microsoft.Win32.RegistryKey RegKeyProxy = Reg_GetCurrentUser(@"Software\Microsoft\Windows\CurrentVersion\Internet Settings\");
                    try
                    {
                        ProxyEnable = (int)RegKeyProxy.GetValue("ProxyEnable");
                        ProxyServer = (string)RegKeyProxy.GetValue("ProxyServer");
                        string[] ProxySetting = ProxyServer.Split(';');
                        for (int i = 0; i < ProxySetting.Length; i++)
                        {
                            if (ProxySetting[i].IndexOf("http=") >= 0)
                            {
                                ProxyServer = ProxySetting[i].Substring(ProxySetting[i].IndexOf("http=") + 5);
                            }
                        }

                    }
                    catch (Exception e)
                    {
                        ProxyEnable = 0;
                        ProxyServer = "";
                    }
                    if (ProxyEnable == 1)
                    {
                        System.Net.ServicePointManager.Expect100Continue = false;
                        System.Net.WebProxy proxy = new System.Net.WebProxy(ProxyServer);
                        proxy.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials;
                        myRequest.Proxy = proxy;
                    }
                    else
                        myRequest.Proxy = null;
                }
                else
                    myRequest.Proxy = null;


                string cookiestring = "Cookie=OMNISTORE_VER=1_0;";
                cookiestring = inlastCommand.AddLastCommandToHeader(cookiestring);
                cookiestring += ";c=0" + ";v=" + versionString + ";EEE_MANU=" + stringManufacturer + ";EEE_PROD=" + stringProductName + ";OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor) + ";sid=" + sid + ";rand=" + DateTime.Now.Ticks;
                myRequest.Headers.Add("Cookie", cookiestring);


                if (UseGZIP)
                {
                    myRequest.Headers.Add("X-Omni-Resp-Encoding", "gzip");
                }

                //should add authentication string
                if (isgroupaware)
                {
                    // A fresh signature is made for each request from the current millisecond
                    // timestamp.
                    string authorizeString = makeAuthorizeString();
                    myRequest.Headers.Add("Authorization", authorizeString);
                   
                }
                UTF8Encoding encoding = new UTF8Encoding();
                // The body is UTF-8, and ContentLength counts bytes, so a character that encodes
                // to two bytes adds 2.
                byte[] encodedBytes = encoding.GetBytes(dataStr);

                myRequest.ContentLength = encodedBytes.Length;
                transBegin = System.DateTime.Now;
                Stream newStream = myRequest.GetRequestStream();
                // Throttling applies for speeds from 1 to 1999 when access is not local: the body
                // goes out in 1024-byte pieces with a sleep of 1000 / speed milliseconds after
                // each. Example: 500 gives 2 ms per piece; integer division makes any speed above
                // 1000 sleep 0 ms.
                if (uploadSpeed > 0 && uploadSpeed < 2000 && !HomeCloud_isLocalAccess())
                {
                    if (ShowAllLog)
                        debugLog("INFO", "speedUpload limit:" + uploadSpeed);
                    int limitSpeed = uploadSpeed;
                    for (int i = 0; i < encodedBytes.Length; i = i + 1024)
                    {
                        // The last piece carries the remainder: 2500 bytes go out as 1024, 1024
                        // and 452.
                        if ((encodedBytes.Length - i) < 1024)
                            newStream.Write(encodedBytes, i, encodedBytes.Length - i);
                        else
                            newStream.Write(encodedBytes, i, 1024);
                        System.Threading.Thread.Sleep(1000 / limitSpeed);
                    }
                }
                else
                {
                    if (ShowAllLog)
                        debugLog("INFO", "speedUpload no limit!");
                    newStream.Write(encodedBytes, 0, encodedBytes.Length);
                }
                newStream.Close();


                // An error status makes GetResponse throw a WebException, which is handled in the
                // first catch below.
                HttpWebResponse myResponse = (HttpWebResponse)myRequest.GetResponse();

                string isCompress = "";
                StringBuilder inflateres = new StringBuilder("");
                // The reply is inflated only when the server marks it as gzip; an inflate error
                // leaves inputXML empty, and that empty string is returned.
                if (myResponse.ContentEncoding == "gzip")
                {

                    StringBuilder sb = new StringBuilder();
                    try
                    {
                        GZipStream gZipStream = new GZipStream(myResponse.GetResponseStream(), CompressionMode.Decompress);
                        int totalbytes = 0;
                        int readbytes = 0;
                        byte[] buffer = new byte[256];
                        using (StreamReader reader = new StreamReader(gZipStream, encoding))
                        {
                            isCompress = reader.ReadToEnd();
                        }

                    }
                    catch
                    {

                    }
                    if (!string.IsNullOrEmpty(isCompress))
                    {
                        inputXML = isCompress;
                    }
                }
                else
                {
                    using (StreamReader myStreamReader = new System.IO.StreamReader(myResponse.GetResponseStream(), encoding))
                    {
                        inputXML = myStreamReader.ReadToEnd();
                    }
                    
                }
                myResponse.Close();

                transEnd = System.DateTime.Now;


                // Whole seconds since 1970 in local time, rounded. The round trip runs from just
                // before the request stream is opened, including any throttling, to the end of
                // reading the reply.
                long lastTimestamp_t = System.Convert.ToInt64((transEnd - unix_start_time).TotalSeconds);

                long lastRTT_t = (long)(transEnd - transBegin).TotalMilliseconds;
                string reqUrl = rUrl;
                // The size is the sum of request and reply character counts, not bytes.
                long reqSize_t = (dataStr.Length + inputXML.Length);
                inlastCommand.setLastCommandData(reqUrl, lastTimestamp_t, lastRTT_t, reqSize_t);
                try
                {
                    Microsoft.Win32.RegistryKey RegKeyLastCommandInWebstorage = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                    // LCTWS is blank after a success and 1 after a WebException; other exceptions
                    // leave it unchanged.
                    RegKeyLastCommandInWebstorage.SetValue("LCTWS", "");
                }
                catch
                {

                }

                return inputXML;
            }
            catch (WebException webEx)
            {
                // Every WebException here, whichever relay the URL points at, sets the web relay
                // flag.
                SURL1.inwebRelayURL_lastConnFail = true;

                try
                {
                    Microsoft.Win32.RegistryKey RegKeyLastCommandInWebstorage = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                    RegKeyLastCommandInWebstorage.SetValue("LCTWS", "1");
                }
                catch
                {

                }

                debugLog("ERROR", "postData WebException error, url = " + rUrl + ", error message = " + webEx.Message + ", stack trace = " + webEx.StackTrace);
                try
                {
                    if (webEx.Status == WebExceptionStatus.ProtocolError)
                    {
                        if (webEx.Response != null)
                        {
                            HttpWebResponse errorResponse = (HttpWebResponse)webEx.Response;
                            if (errorResponse.StatusCode == HttpStatusCode.Forbidden)
                            {
                                // CallApiStatus2OP runs inside a try here, so a registry failure
                                // during logout still ends in the 999 return.
                                CallApiStatus2OP();
                            }
                        }
                    }

                }

                catch
                {

                }

                return "<status>999</status>";
            }
            catch (System.Exception CANT)
            {
                debugLog("ERROR", "postData Exception error, url = " + rUrl + ", error message = " + CANT.Message + ", stack trace = " + CANT.StackTrace);
                return "<status>999</status>";
            }
        }

        /// <summary>
        /// Returns the length in bytes; a missing file makes FileInfo.Length throw
        /// FileNotFoundException to the caller.
        /// </summary>
        private long getFileSize(string path)
        {
            long result;
            FileInfo fi = new FileInfo(path);
            result = fi.Length;
            fi = null;
            return result;
        }

        /// <summary>
        /// Writes one string value under the user's File\&lt;key&gt; subkey, creating the subkey if
        /// needed, so sizes are stored as decimal text. A null key from Reg_GetCurrentUser throws
        /// to the caller.
        /// </summary>
        private void updateOnProcessingFileValue(string key, string name, string value)
        {
            Microsoft.Win32.RegistryKey OmniSubKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\File\\" + key));
            if (value == "")
                OmniSubKey.SetValue(name, "");
            else
                OmniSubKey.SetValue(name, value);
            OmniSubKey.Close();
            OmniSubKey = null;

        }

        /// <summary>
        /// Writes under BigPacker\Outbox\&lt;key&gt;, where key is the message id and the value
        /// name is the full file path. An empty key comes back from findBigPackerMessageIDFromPath
        /// when no level matches, and the value then lands directly under Outbox.
        /// </summary>
        private void updateOnProcessingBigPackerValue(string key, string name, string value)
        {

            {
                Microsoft.Win32.RegistryKey OmniSubKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BigPacker\\Outbox\\" + key));
                if (value == "")
                    OmniSubKey.SetValue(name, "");
                else
                {
                    OmniSubKey.SetValue(name, value);
                }
                OmniSubKey.Close();
                OmniSubKey = null;
            }
        }

        /// <summary>
        /// Reads the stored transaction id for a file and hash, or returns empty when the key or
        /// the value is missing. The subkey name is the path with each separator turned into _, cut
        /// to 100 characters, followed by the 128-character hash, so C:\a\f.txt with hash h gives
        /// C:_a_f.txth. Two paths that share their first 100 characters and their content share one
        /// entry. The keys are opened read-only, so nothing is created.
        /// </summary>
        private string getTransID(string filePath, string hashValue)
        {
            string result = "";
            filePath = filePath.Replace(@"\", "_").Replace(Path.DirectorySeparatorChar, '_');
            if (filePath.Length > 100)
                filePath = filePath.Substring(0, 100);

            Microsoft.Win32.RegistryKey myKey = null;
            Microsoft.Win32.RegistryKey fileKey = null;
            myKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\") + userID + "\\UploadTransaction\\");
            if (myKey == null)
                return "";
            fileKey = myKey.OpenSubKey(filePath + hashValue);
            if (fileKey == null)
                return "";
            result = (string)fileKey.GetValue("TransID");
            if (result == null)
                return "";
            myKey.Close();
            fileKey.Close();
            myKey = null;
            fileKey = null;
            return result;
        }

        /// <summary>
        /// Stores transactionID under the key name that getTransID builds, or deletes that key when
        /// transactionID is empty. A new entry also gets a Time value, which later updates keep.
        /// Every error is swallowed, including DeleteSubKeyTree on a key that does not exist.
        /// </summary>
        private void setTransID(string filePath, string hashValue, string transactionID)
        {
            try
            {
                filePath = filePath.Replace(@"\", "_").Replace(Path.DirectorySeparatorChar, '_');
                if (filePath.Length > 100)
                    filePath = filePath.Substring(0, 100);
                Microsoft.Win32.RegistryKey myKey = null;
                Microsoft.Win32.RegistryKey fileKey = null;
                if (transactionID == "")
                {
                    myKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\UploadTransaction"));
                    myKey.DeleteSubKeyTree(filePath + hashValue);
                }
                else
                {
                    myKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\UploadTransaction\\"));
                    fileKey = myKey.CreateSubKey(filePath + hashValue, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                    fileKey.SetValue("TransID", transactionID);

                    if ((string)fileKey.GetValue("Time") == null)
                        fileKey.SetValue("Time", DateTime.Now);
                    fileKey.Close();
                    myKey.Close();
                    fileKey = null;
                    myKey = null;
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes one value under the user's Stat subkey; UploadBinaryFile stores UploadBps there
        /// as a level followed by | and the tick count.
        /// </summary>
        private void setBandWidth(string key, string value)
        {
            Microsoft.Win32.RegistryKey OmniSubKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\Stat"));
            OmniSubKey.SetValue(key, value);
            OmniSubKey.Close();
            OmniSubKey = null;

        }
        
        /* Add UploadFileEx to UploadBinaryFile for using binary stream */
        public string UploadBinaryFile(string uploadfile, string url, long offset,long fileSize)
        {
            // Streams filePath from offset to its end as a raw POST body and returns the reply. It
            // returns an empty string on a cancel, short send or error, and null when
            // originalFilePath vanishes at a 100 KB check. Write buffering is off, so bytes go out
            // as they are written. Each block updates the tray heartbeat, progress keys and
            // tooltip; every 20 blocks it records a bandwidth level and asks isStopOpNow whether
            // to abandon the transfer.
            FileStream fileStream = null;
            Stream requestStream = null;
            DateTime transBegin;
            DateTime transEnd;
            try
            {
                Uri uri = new Uri(url);

                HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(uri);

                // Inherited users sign with the HMAC header, as in the init and finish requests.
                if (inUserId != userID && !string.IsNullOrEmpty(inUserId))
                {
                    string authorizeString = makeAuthorizeString();
                    httpWebRequest.Headers.Add("Authorization", authorizeString);
                }
                

                string cookiestring = "Cookie=OMNISTORE_VER=1_0;";
                cookiestring = inlastCommand.AddLastCommandToHeader(cookiestring);
                cookiestring += ";c=0" + ";v=" + versionString + ";EEE_MANU=" + stringManufacturer + ";EEE_PROD=" + stringProductName + ";OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor) + ";sid=" + sid + ";rand=" + DateTime.Now.Ticks;
                httpWebRequest.Headers.Add("Cookie", cookiestring);
                httpWebRequest.Method = "POST";
                httpWebRequest.Timeout = System.Threading.Timeout.Infinite;
                // AddProxy reads its own settings; the speed value is read separately just below.
                AddProxy(ref httpWebRequest);


                int uploadSpeed = 0;

                Microsoft.Win32.RegistryKey RegKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"));
                try
                {
                    uploadSpeed = System.Convert.ToInt32((string)RegKey.GetValue("UploadSpeedInKbps"));
                }
                catch
                {
                }

                fileStream = new FileStream(uploadfile, FileMode.Open, FileAccess.Read);
                long contentLength = fileStream.Length;
                // Example: a 10000-byte file with an offset of 4000 declares 6000 bytes, and the
                // loop below must write exactly that many.
                httpWebRequest.ContentLength = contentLength - offset;

                // With buffering off, ContentLength has to be set before GetRequestStream, as it
                // is above.
                httpWebRequest.AllowWriteStreamBuffering = false;

                requestStream = httpWebRequest.GetRequestStream();

                byte[] buffer = new byte[Math.Min(4096, fileStream.Length)];

                int bytesRead = 0;
                int progLength = 0;
                long totalBytesRead = offset;
                long totalBytesReadForProgress = totalBytesRead;
                // Seeking to the offset skips the bytes the relay already holds.
                fileStream.Position = offset;
                int bandWidthCounter = 0;

                transBegin = System.DateTime.Now;
                DateTime bandwidthBegin = System.DateTime.Now;
                if (uploadSpeed > 0 && uploadSpeed < 2000 && !HomeCloud_isLocalAccess())
                {
                    if (ShowAllLog)
                        debugLog("INFO", "speedUpload limit:" + uploadSpeed);
                }
                else
                {
                    if (ShowAllLog)
                        debugLog("INFO", "speedUpload no limit!");
                }
                while ((bytesRead = fileStream.Read(buffer, 0, buffer.Length)) != 0)
                {
                    try
                    {
                        totalBytesRead += bytesRead;



                        // After each step of more than 102400 bytes, the source file's existence
                        // is tested and the speed setting is read again, so a changed limit
                        // applies during the transfer.
                        if (totalBytesRead - totalBytesReadForProgress > 102400)
                        {
                            totalBytesReadForProgress = totalBytesRead;
                            //Check source file again for editing while uploading
                            if (!File.Exists(originalFilePath))
                            {
                                //Means the file is editing while uploading;
                                fileStream.Close();
                                fileStream.Dispose();
                                fileStream = null;
                                return null;
                            }

                            //Check if Change BandWidth in setting options
                            try
                            {
                                uploadSpeed = System.Convert.ToInt32((string)RegKey.GetValue("UploadSpeedInKbps"));
                            }
                            catch (Exception e)
                            {
                                uploadSpeed = 0;
                            }
                        }

                        // With a limit, each block waits 4096 / speed milliseconds: 500 gives 8
                        // ms, about 500 KB per second, and 1999 gives 2 ms.
                        if (uploadSpeed > 0 && uploadSpeed < 2000 && !HomeCloud_isLocalAccess())
                        {
                            System.Threading.Thread.Sleep(4096 / uploadSpeed);
                        }


                        try
                        {
                            requestStream.Write(buffer, 0, bytesRead);
                            bandWidthCounter += bytesRead;
                            // Fires once the counter reaches 20 blocks of the current size.
                            // Example: 81920 bytes in 2000 ms gives 81920*8/1024/2 = 320, which
                            // falls between 256 and 1024 and is stored as 512. Values above 1024
                            // store 1024, and values below 256 store 256.
                            if (!(bandWidthCounter < (bytesRead * 20)))
                            {
                                transEnd = System.DateTime.Now;
                                float newBandWidth = (bytesRead * 20) * 8 / 1024 / ((float)(transEnd - bandwidthBegin).TotalMilliseconds / 1000);
                                if (newBandWidth > 1024)
                                    newBandWidth = 1024;
                                else if (newBandWidth < 256)
                                    newBandWidth = 256;
                                else
                                    newBandWidth = 512;
                                setBandWidth("UploadBps", System.Convert.ToString((long)newBandWidth) + "|" + System.DateTime.Now.Ticks);
                                bandwidthBegin = System.DateTime.Now;
                                bandWidthCounter = 0;

                                // A stop request from isStopOpNow, or a vanished source file,
                                // abandons the transfer and returns an empty string.
                                if (isStopOpNow(isBackup))
                                {
                                    if (requestStream != null)
                                    {
                                        requestStream.Close();
                                        requestStream.Dispose();
                                        requestStream = null;
                                    }

                                    if (fileStream != null)
                                    {
                                        fileStream.Close();
                                        fileStream.Dispose();
                                        fileStream = null;
                                    }

                                    return "";
                                }
                                else
                                {
                                    if (!File.Exists(originalFilePath))
                                    {

                                        if (requestStream != null)
                                        {
                                            requestStream.Close();
                                            requestStream.Dispose();
                                            requestStream = null;
                                        }

                                        if (fileStream != null)
                                        {
                                            fileStream.Close();
                                            fileStream.Dispose();
                                            fileStream = null;
                                        }

                                        return "";
                                    }
                                }


                            }

                        }
                        catch
                        {
                            // A write failure closes both streams and returns an empty string,
                            // which uploadAFile turns into 999 while keeping the transaction for a
                            // later resume.
                            if (requestStream != null)
                            {
                                requestStream.Close();
                                requestStream.Dispose();
                                requestStream = null;
                            }

                            if (fileStream != null)
                            {
                                fileStream.Close();
                                fileStream.Dispose();
                                fileStream = null;
                            }

                            return "";
                        }

                        // The percentage uses the absolute position, so a resumed upload starts
                        // above 0: with 4000 of 10000 bytes already held and one 4096-byte block
                        // sent, it shows 80.
                        progLength = System.Convert.ToInt32(totalBytesRead * 100 / fileStream.Length);

                        // The tray heartbeat is refreshed on every chunk, through a key of its own: under
                        // Mono, the Close of another key of this path (setToolTip's) ends RegKey.
                        using (Microsoft.Win32.RegistryKey trayKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel")))
                            trayKey.SetValue("SystemTrayStatus", System.DateTime.Now.Year + "/" + System.DateTime.Now.Month + "/" + System.DateTime.Now.Day + " " + System.DateTime.Now.Hour + ":" + System.DateTime.Now.Minute + ":" + System.DateTime.Now.Second);

                        // FileSize is read again from originalFilePath on each block, so a missing
                        // file throws here; the per-block catch logs it and the loop goes on.
                        updateOnProcessingFileValue("OnProcessingUploadFile", "ProcessedSize", totalBytesRead.ToString());
                        updateOnProcessingFileValue("OnProcessingUploadFile", "FilePath", originalFilePath);
                        updateOnProcessingFileValue("OnProcessingUploadFile", "FileSize", getFileSize(originalFilePath).ToString());

                        String smsg = fileName;
                        if (smsg.Length > 30)
                        {
                            smsg = smsg.Substring(0, 30) + "...";
                        }
                        // The tooltip shows the first 30 characters of fileName, then ..., then
                        // the percentage, for example abcdefghijklmnopqrstuvwxyz0123... 45%.
                        setToolTip(smsg + " " + Convert.ToString(progLength) + "%");

                        if (isBackup)
                        {
                            updateOnProcessingFileValue("OnProcessingBackupFile", "ProcessedSize", totalBytesRead.ToString());
                            updateOnProcessingFileValue("OnProcessingBackupFile", "FilePath", originalFilePath);
                            updateOnProcessingFileValue("OnProcessingBackupFile", "FileSize", getFileSize(originalFilePath).ToString());
                        }
                        else
                        {
                            if (originalFilePath.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                            {
                                updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", totalBytesRead.ToString());
                                updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Direction", "UPLOAD");
                                updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FilePath", originalFilePath);
                                updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FileSize", getFileSize(originalFilePath).ToString());

                            }
                            else
                            {
                                // A file outside the main sync folder is checked only against the
                                // first BIGPACKER entry; the loop stops there whether or not the
                                // path matched, and only paths containing BigPackerData are
                                // recorded.
                                for (int i = 0; i < specialFolderListCount; i++)
                                {
                                    if (specialFolderDisplayList[i] == "BIGPACKER")
                                    {
                                        if (originalFilePath.ToLower().StartsWith(specialFolderLocalPathList[i].ToLower()))
                                        {
                                            if (originalFilePath.Contains("BigPackerData"))
                                                updateOnProcessingBigPackerValue(findBigPackerMessageIDFromPath(originalFilePath, specialFolderLocalPathList[i]), originalFilePath, totalBytesRead.ToString());
                                        }
                                        break;
                                    }
                                }
                            }
                        }

                    }
                    catch (Exception e)
                    {
                        // A failure in the progress bookkeeping is logged, and the loop continues
                        // with the next block.
                        debugLog("ERROR", "UploadBinaryFile while Error!" + e.Message);
                    }
                }

                requestStream.Close();
                requestStream.Dispose();
                requestStream = null;

                setToolTip("");
                // A short send ends here without reading a reply. totalBytesRead starts at offset,
                // so it must reach the fileSize that uploadAFile measured; a file whose length
                // changed gives an empty string.
                if (totalBytesRead != fileSize)
                {
                    if (requestStream != null)
                    {
                        requestStream.Close();
                        requestStream.Dispose();
                        requestStream = null;
                    }

                    if (fileStream != null)
                    {
                        fileStream.Close();
                        fileStream.Dispose();
                        fileStream = null;
                    }

                    return "";
                }

                // The reply is requested only after the whole body has been written.
                WebResponse webResponse = httpWebRequest.GetResponse();

                Stream stream = webResponse.GetResponseStream();

                StreamReader streamReader = new StreamReader(stream);

                transEnd = System.DateTime.Now;


                long lastTimestamp_t = System.Convert.ToInt64((transEnd - unix_start_time).TotalSeconds);

                long lastRTT_t = (long)(transEnd - transBegin).TotalMilliseconds;
                string reqUrl = url;
                // The recorded size is the number of bytes sent in this call, not the file size.
                long reqSize_t = (totalBytesRead - offset);
                inlastCommand.setLastCommandData(reqUrl, lastTimestamp_t, lastRTT_t, reqSize_t);
                progLength = 100;
                if (requestStream != null)
                {
                    requestStream.Close();
                    requestStream.Dispose();
                    requestStream = null;
                }

                if (fileStream != null)
                {
                    fileStream.Close();
                    fileStream.Dispose();
                    fileStream = null;
                }

                RegKey.Close();
                RegKey = null;
                try
                {
                    Microsoft.Win32.RegistryKey RegKeyLastCommandInWebstorage = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                    RegKeyLastCommandInWebstorage.SetValue("LCTWS", "");
                }
                catch
                {

                }
                // The reply is read and the response closed: under Mono an unclosed one keeps its
                // connection, and two such stop every later request to the relay.
                string reply = streamReader.ReadToEnd();
                webResponse.Close();
                return reply;

            }
            catch (WebException webEx)
            {
                // A failure to create the request or to get the response lands here: the relay is
                // flagged, LCTWS is set to 1 and an empty string is returned.
                SURL1.inwebRelayURL_lastConnFail = true;
                try
                {
                    Microsoft.Win32.RegistryKey RegKeyLastCommandInWebstorage = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                    RegKeyLastCommandInWebstorage.SetValue("LCTWS", "1");
                }
                catch
                {

                }

                debugLog("ERROR", "UploadBinaryFile Error!" + webEx.Message);

                if (requestStream != null)
                {
                    requestStream.Close();
                    requestStream.Dispose();
                    requestStream = null;
                }

                if (fileStream != null)
                {
                    fileStream.Close();
                    fileStream.Dispose();
                    fileStream = null;
                }

                return "";
            }
            catch (Exception e)
            {
                debugLog("ERROR", "UploadBinaryFile Error!" + e.Message);


                if (requestStream != null)
                {
                    requestStream.Close();
                    requestStream.Dispose();
                    requestStream = null;
                }

                if (fileStream != null)
                {
                    fileStream.Close();
                    fileStream.Dispose();
                    fileStream = null;
                }
                progressValue = 100;

                

                return "";
            }
        }

        /// <summary>
        /// Reads AWSEnable from BackupSetting, or null when it is missing. Nothing here catches, so
        /// a registry failure throws to isStopOpNow, whose catch then reports no stop.
        /// </summary>
        string getBackupEnable()
        {
            string result;
            Microsoft.Win32.RegistryKey RegKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));

            result = (string)RegKey.GetValue("AWSEnable");
            RegKey.Close();
            RegKey = null;
            return result;
        }

        /// <summary>
        /// Writes the tray text to Smsg on the product key; UploadBinaryFile writes an empty string
        /// once the body is sent.
        /// </summary>
        void setToolTip(string msg)
        {
            Microsoft.Win32.RegistryKey RegKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"));

            RegKey.SetValue("Smsg", msg);
            RegKey.Close();
            RegKey = null;
        }

        /// <summary>
        /// True only when BackupEnable is the string 1; a missing value or any failure gives false.
        /// </summary>
        bool getRealBackEnable()
        {
            bool result = false;
            try
            {
                Microsoft.Win32.RegistryKey RegKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));



                string resultString = (string)RegKey.GetValue("BackupEnable");
                if (resultString != null)
                {
                    if ((resultString) == "1")
                        result = true;
                }
                RegKey.Close();
                RegKey = null;
            }
            catch
            {
            }
            return result;
        }

        /// <summary>
        /// Returns DisableSync, null when the value is missing, or empty when reading fails.
        /// </summary>
        string getDisableSync()
        {
            string result = "";

            try
            {
                Microsoft.Win32.RegistryKey RegKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));

                result = (string)RegKey.GetValue("DisableSync");
                RegKey.Close();
                RegKey = null;
            }
            catch
            {
            }

            return result;
        }

        /// <summary>
        /// Decides whether an upload in progress should be dropped. AWSEnable 0 stops every upload.
        /// A backup also stops when BackupEnable is not 1 or the schedule check places it outside
        /// its window. Any other upload stops when DisableSync is 1. Any exception means continue.
        /// </summary>
        bool isStopOpNow(bool isBackup)
        {
            
            try
            {
                
                
                if (getBackupEnable() == "0")
                {
                    return true;
                }
                if (isBackup)
                {
                    if (!getRealBackEnable() || checkIfNeedDropBackupBecauseofScheduleStopTime())
                    {
                        return true;
                    }
                }
                else
                {
                    if (getDisableSync() == "1")
                    {
                        return true;
                    }
                }
            }
            catch
            {
            }
            return false;
        }

     
        /// <summary>
        /// Applies only when DisableBackupAutomation is 1; it then returns true, meaning drop,
        /// outside the allowed days and times. Missing values default to every day from 00:00 to
        /// 23:59.
        /// </summary>
        bool checkIfNeedDropBackupBecauseofScheduleStopTime()
        {

            if (getAutomation("DisableBackupAutomation") == "1")
            {

                Microsoft.Win32.RegistryKey RegKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));
                string backupday, backupStartTime, backupStopTime;
                try
                {
                    backupday = (string)RegKey.GetValue("BackupDay");
                    backupStartTime = (string)RegKey.GetValue("BackupStartTime");
                    backupStopTime = (string)RegKey.GetValue("BackupStopTime");
                }
                catch
                {
                    backupday = "1,2,3,4,5,6,7";
                    backupStartTime = "00:00";
                    backupStopTime = "23:59";
                }
                if (backupday == null) backupday = "1,2,3,4,5,6,7";
                if (backupStartTime == null) backupStartTime = "00:00";
                if (backupStopTime == null) backupStopTime = "23:59";
                RegKey.Close();
                RegKey = null;
                // DayOfWeek gives Sunday as 0, which is mapped to 7, so days run from 1 for Monday
                // to 7 for Sunday, matching the 1,2,3,4,5,6,7 default; the day test is a substring
                // search.
                string weekday = Convert.ToString((int)DateTime.Now.DayOfWeek);
                if (weekday == "0") weekday = "7";
                // Times compare as zero-padded HH:mm text, so text order follows time order, and
                // 09:30 lies between 08:00 and 18:00. Stored times must be padded the same way.
                // The stop minute itself counts as inside, and a start later than the stop, such
                // as 22:00 to 06:00, matches no time.
                string currenttime = String.Format("{0:00}", DateTime.Now.Hour) + ":" +
                                     String.Format("{0:00}", DateTime.Now.Minute);

                if (backupday.Contains(Convert.ToString(weekday)))
                {
                    if (string.Compare(currenttime, backupStartTime) >= 0 && string.Compare(currenttime, backupStopTime) <= 0)
                    {
                        return false;
                    }
                    else
                    {
                        return true;
                    }
                }
                else
                {
                    return true;
                }
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Reads one named value from BackupSetting, or null when it is missing; exceptions go to
        /// the caller.
        /// </summary>
        String getAutomation(string type)
        {
            string result;
            Microsoft.Win32.RegistryKey RegKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel\\" + userID + "\\BackupSetting"));

            result = (string)RegKey.GetValue(type);
            RegKey.Close();
            RegKey = null;
            return result;
        }

        /// <summary>
        /// Walks up from path until its parent equals bigPackerPath and returns the name of the
        /// level just below that folder. Example: with bigPackerPath C:\bp and path
        /// C:\bp\m1\BigPackerData\f, it returns m1. The comparison is exact and case-sensitive, so
        /// a trailing separator on bigPackerPath never matches. After 100 levels, or past the root
        /// where GetDirectoryName gives null, it returns empty.
        /// </summary>
        public string findBigPackerMessageIDFromPath(string path, string bigPackerPath)
        {
            for (int i = 0; i < 100; i++)
            {
                if (Path.GetDirectoryName(path) == bigPackerPath)
                {
                    return Path.GetFileName(path);
                }
                path = Path.GetDirectoryName(path);
            }
            return "";
        }

        /// <summary>
        /// A multipart upload like UploadFileEx1, but posted to url as given, with the supplied
        /// CookieContainer, no custom cookie or Authorization header, and the instance's fileName
        /// as the file name. Returns the reply, or null when originalFilePath disappears during the
        /// send or on any error.
        /// </summary>
        public string UploadFileEx(string uploadfile, string url, string fileFormName, string contenttype, NameValueCollection querystring, CookieContainer cookies)
        {
            try
            {

                if (fileFormName == null || fileFormName.Length == 0)
                {
                    fileFormName = "file";
                }
                if (contenttype == null || contenttype.Length == 0)
                {
                    contenttype = "application/octet-stream";
                }

                String queryString = "?";

                if (querystring != null)
                {
                    foreach (Object okey in querystring.Keys)
                    {
                        String key = (String)okey;
                        queryString += key + "=" + querystring.Get(key) + "&";
                    }
                }



                Uri uri = new Uri(url);
                string boundary = "----------" + DateTime.Now.Ticks.ToString("x");

                HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(uri);
                // A null container means no cookies are stored or sent for this request.
                httpWebRequest.CookieContainer = cookies;
                httpWebRequest.ContentType = "multipart/form-data; boundary=" + boundary;
                httpWebRequest.Method = "POST";
                httpWebRequest.Timeout = System.Threading.Timeout.Infinite;

                int uploadSpeed = 0;
                string useProxy = "";
                string proxyUID = "";
                string proxyPassword = "";
                string proxyUrl = "";
                string proxyPort = "";
                string proxyDomain = "";

                Microsoft.Win32.RegistryKey RegKey = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"));
                try
                {
                    uploadSpeed = System.Convert.ToInt32((string)RegKey.GetValue("UploadSpeedInKbps"));
                    useProxy = (string)RegKey.GetValue("UseProxy");
                    proxyUID = (string)RegKey.GetValue("ProxyUID");
                    proxyPassword = (string)RegKey.GetValue("ProxyPassword");
                    proxyUrl = (string)RegKey.GetValue("ProxyUrl");
                    proxyPort = (string)RegKey.GetValue("ProxyPort");
                }
                catch (Exception e)
                {
                    uploadSpeed = 0;
                    // The fallback is N, no proxy, when the settings cannot be read.
                    useProxy = "N";
                    proxyUID = "";
                    proxyPassword = "";
                    proxyUrl = "";
                    proxyPort = "";
                }

                if (useProxy == "Y")
                {
                    System.Net.ServicePointManager.Expect100Continue = false;
                    string proxyStr = "http://" + proxyUrl + ":" + proxyPort + "/";
                    System.Net.WebProxy proxy = new System.Net.WebProxy(proxyStr);
                    if (proxyUID.Length > 0)
                    {
                        System.Net.NetworkCredential nw = new System.Net.NetworkCredential(proxyUID, proxyPassword);
                        if (proxyDomain.Length > 0)
                        {
                            nw.Domain = proxyDomain;
                        }
                        proxy.Credentials = nw;
                    }
                    httpWebRequest.Proxy = proxy;

                }
                else if (useProxy == "A")//auto detect
                {
                    int ProxyEnable = 0;
                    string ProxyServer = "";
                    Microsoft.Win32.RegistryKey RegKeyProxy = Reg_GetCurrentUser(@"Software\Microsoft\Windows\CurrentVersion\Internet Settings\");
                    try
                    {
                        ProxyEnable = (int)RegKeyProxy.GetValue("ProxyEnable");
                        ProxyServer = (string)RegKeyProxy.GetValue("ProxyServer");
                        string[] ProxySetting = ProxyServer.Split(';');
                        for (int j = 0; j < ProxySetting.Length; j++)
                        {
                            if (ProxySetting[j].IndexOf("http=") >= 0)
                            {
                                ProxyServer = ProxySetting[j].Substring(ProxySetting[j].IndexOf("http=") + 5);
                            }
                        }

                    }
                    catch (Exception e)
                    {
                        ProxyEnable = 0;
                        ProxyServer = "";
                    }
                    if (ProxyEnable == 1)
                    {
                        System.Net.ServicePointManager.Expect100Continue = false;
                        System.Net.WebProxy proxy = new System.Net.WebProxy(ProxyServer);
                        proxy.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials;
                        httpWebRequest.Proxy = proxy;
                    }
                    else
                        httpWebRequest.Proxy = null;
                }
                else
                    httpWebRequest.Proxy = null;

                StringBuilder sb = new StringBuilder();
                if (querystring != null)
                {
                    foreach (Object okey in querystring.Keys)
                    {
                        String key = (String)okey;
                        sb.Append("--");
                        sb.Append(boundary);
                        sb.Append("\r\n");
                        sb.Append("Content-Disposition: form-data; name=\"");
                        sb.Append(key);
                        sb.Append("\"");
                        sb.Append("\r\n\r\n");
                        sb.Append(querystring.Get(key));
                        sb.Append("\r\n");
                    }
                }
                sb.Append("--");
                sb.Append(boundary);
                sb.Append("\r\n");
                sb.Append("Content-Disposition: form-data; name=\"");
                sb.Append(fileFormName);
                sb.Append("\"; filename=\"");
                sb.Append(fileName);
                sb.Append("\"");
                sb.Append("\r\n");
                sb.Append("Content-Type: ");
                sb.Append(contenttype);
                sb.Append("\r\n");
                sb.Append("\r\n");

                string postHeader = sb.ToString();

                byte[] postHeaderBytes = Encoding.UTF8.GetBytes(postHeader);
                byte[] boundaryBytes = Encoding.ASCII.GetBytes("\r\n--" + boundary + "\r\n");
                FileStream fileStream = new FileStream(uploadfile, FileMode.Open, FileAccess.Read);
                // Content-Length is fixed from the stream length before sending, as in
                // UploadFileEx1.
                long contentLength = postHeaderBytes.Length + fileStream.Length + boundaryBytes.Length;

                httpWebRequest.ContentLength = contentLength;

                Stream requestStream = httpWebRequest.GetRequestStream();

                requestStream.Write(postHeaderBytes, 0, postHeaderBytes.Length);
                byte[] buffer = new byte[(int)Math.Min(4096, fileStream.Length)];

                int bytesRead = 0;
                int i = 0;
                int totalLength = 0;
                int lastLength = 0;


                while ((bytesRead = fileStream.Read(buffer, 0, buffer.Length)) != 0)
                {
                    totalLength = totalLength + bytesRead;
                    // The existence of originalFilePath is tested after each step of more than 100
                    // KB, and the method returns null at once if the file is gone.
                    if (totalLength - lastLength > 102400)
                    {
                        lastLength = totalLength;
                        //Check source file again for editing while uploading
                        if (!File.Exists(originalFilePath))
                        {
                            return null;
                        }
                    }

                    requestStream.Write(buffer, 0, bytesRead);
                    i = System.Convert.ToInt32(totalLength * 100 / fileStream.Length);

                    // RegKey, opened once before the loop, stamps the tray heartbeat on every
                    // block.
                    RegKey.SetValue("SystemTrayStatus", System.DateTime.Now.Year + "/" + System.DateTime.Now.Month + "/" + System.DateTime.Now.Day + " " + System.DateTime.Now.Hour + ":" + System.DateTime.Now.Minute + ":" + System.DateTime.Now.Second);

                    updateOnProcessingFileValue("OnProcessingUploadFile", "ProcessedSize", totalLength.ToString());

                    if (isBackup)
                    {
                        updateOnProcessingFileValue("OnProcessingBackupFile", "ProcessedSize", totalLength.ToString());
                    }
                    else
                    {
                        // Every non-backup upload counts as a sync-folder upload here;
                        // mainSyncFolderPath is not consulted.
                        updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", totalLength.ToString());
                    }

                }
                requestStream.Write(boundaryBytes, 0, boundaryBytes.Length);



                WebResponse webResponse = httpWebRequest.GetResponse();

                Stream stream = webResponse.GetResponseStream();

                StreamReader streamReader = new StreamReader(stream);


                i = 100;
                fileStream.Close();
                RegKey.Close();
                RegKey = null;
                try
                {
                    Microsoft.Win32.RegistryKey RegKeyLastCommandInWebstorage = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                    RegKeyLastCommandInWebstorage.SetValue("LCTWS", "");
                }
                catch
                {

                }
                return streamReader.ReadToEnd();
            }

            catch (WebException)
            {
                // A WebException and any other exception both return null, but only a WebException
                // flags the relay and sets LCTWS to 1.
                SURL1.inwebRelayURL_lastConnFail = true;
                
                try
                {
                    Microsoft.Win32.RegistryKey RegKeyLastCommandInWebstorage = Reg_GetCurrentUser(GetRealProductCurrentUserRegPath("Software\\OBSAZA\\OmniStore\\LorraVel"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);
                    RegKeyLastCommandInWebstorage.SetValue("LCTWS", "1");
                }
                catch
                {

                }
                progressValue = 100;

           
                
                
                return null;
            }
            catch (Exception)
            {
                progressValue = 100;
               

                return null;
            }

        }

        /** debugLog - save debug messages into awsService log files **/
        private void debugLog(string type, string strLog)
        {
            // Routes messages to log_net_AWS. The type Error, in exactly that case, logs at error
            // level, and INFO logs at info level. Every other type, including ERROR, logs at info
            // level with the type as a prefix. Logging failures are swallowed.
            try
            {
                switch (type)
                {
                    case "Error":
                        log_net_AWS.Error(strLog);
                        break;
                    case "INFO":
                        log_net_AWS.Info(strLog);
                        break;
                    default:
                        log_net_AWS.Info(type + " " + strLog);
                        break;
                }
            }
            catch { }
        }
        // TrustAllCertificatePolicy - for SSL Policy 
        internal class TrustAllCertificatePolicy : System.Net.ICertificatePolicy
        {
            public TrustAllCertificatePolicy()
            { }
            /// <summary>
            /// Accepts a certificate only when the reported problem code is 0; any non-zero problem
            /// rejects it, whatever the class name suggests.
            /// </summary>
            public bool CheckValidationResult(System.Net.ServicePoint sp, System.Security.Cryptography.X509Certificates.X509Certificate cert, System.Net.WebRequest req, int problem)
            {
                return problem == 0;
            }
        }
        
    }
}
