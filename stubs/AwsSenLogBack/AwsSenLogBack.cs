// Stand-in for AwsSenLogBackDll.AwsSenLogBack, the maker's log-upload library that HomeCloudAPI's
// SendLog calls. It zips the files of the Path_Log and Path_Config folders into logFilePath and
// POSTs the zip to the log service: <base>/logupload/<serviceId>/<Path_Zip_FileName>, with the
// account and password as Basic authorization and Content-Type application/zip. The real library
// knows its service's address; here <base> comes from the environment variable AWSSENLOGBACK_URL
// (e.g. https://127.0.0.1:5443), and without it nothing is sent.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.IO.Compression;
using System.Net;
using System.Text;

namespace AwsSenLogBackDll
{
    public class AwsSenLogBack
    {
        public class SendLogBack_Return
        {
            /// <summary>
            /// 0 when the service took the zip; its HTTP status when it refused it; -1 when the zip
            /// could not be made or sent.
            /// </summary>
            public int Status = -1;
            /// <summary>
            /// The service's answer to an accepted upload.
            /// </summary>
            public string RequestToken_return = "";
            public ArrayList ErrorList = new ArrayList();
        }

        public string Path_Zip_Folder = "";
        public List<string> Path_Log = new List<string>();
        public List<string> Path_Config = new List<string>();
        public string Path_Zip_FileName = "";
        public string logFilePath = "";
        public string logFileTempPath = "";

        /// <summary>
        /// flag: passed by SendLog for one area only; its meaning isn't known from the callers and
        /// this stand-in does not use it.
        /// </summary>
        public SendLogBack_Return SendLogBack(string account, string password, string serviceId, bool flag)
        {
            SendLogBack_Return result = new SendLogBack_Return();
            try
            {
                if (File.Exists(logFilePath))
                {
                    File.Delete(logFilePath);
                }
                List<string> folders = new List<string>();
                using (ZipArchive zip = ZipFile.Open(logFilePath, ZipArchiveMode.Create))
                {
                    foreach (string folder in Path_Log.Concat(Path_Config))
                    {
                        string full = Path.GetFullPath(folder);
                        if (folders.Contains(full))
                        {
                            continue;
                        }
                        folders.Add(full);
                        foreach (string file in Directory.GetFiles(full, "*", SearchOption.AllDirectories))
                        {
                            zip.CreateEntryFromFile(file, file.Substring(full.Length).TrimStart('/', '\\').Replace('\\', '/'));
                        }
                    }
                }

                string service = Environment.GetEnvironmentVariable("AWSSENLOGBACK_URL");
                if (string.IsNullOrEmpty(service))
                {
                    result.ErrorList.Add("no log service address: AWSSENLOGBACK_URL is not set");
                    return result;
                }
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(service.TrimEnd('/') + "/logupload/" + Uri.EscapeDataString(serviceId) + "/" + Uri.EscapeDataString(Path_Zip_FileName));
                request.Method = "POST";
                request.ContentType = "application/zip";
                request.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(account + ":" + password)));
                byte[] body = File.ReadAllBytes(logFilePath);
                request.ContentLength = body.Length;
                using (Stream stream = request.GetRequestStream())
                {
                    stream.Write(body, 0, body.Length);
                }
                try
                {
                    using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
                    using (StreamReader reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                    {
                        result.RequestToken_return = reader.ReadToEnd().Trim();
                        result.Status = 0;
                    }
                }
                catch (WebException e) when (e.Response is HttpWebResponse)
                {
                    result.Status = (int)((HttpWebResponse)e.Response).StatusCode;
                    result.ErrorList.Add(e.Message);
                }
            }
            catch (Exception e)
            {
                result.Status = -1;
                result.ErrorList.Add(e.Message);
            }
            return result;
        }
    }
}
