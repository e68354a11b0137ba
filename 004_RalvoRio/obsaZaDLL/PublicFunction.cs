using System;
using System.Globalization;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using Microsoft.Win32;

namespace obsaZaDLL
{
    /// <summary>
    /// What the products' programs know about one installed product and its signed-in user. One
    /// instance stands for the product installed in WorkFolder, found in the registry the way the
    /// programs find their own: HKLM SOFTWARE\OBSAZA\OmniStore\Product holds a value per product
    /// (name = product, data = install folder).
    /// </summary>
    public partial class PublicFunction
    {
        /// <summary>The install folder, ending in "\".</summary>
        public string WorkFolder = "";
        public string ProductName = "";
        /// <summary>The private service gateway the user typed in (UserInputSG), e.g. https://host:port/sg/.</summary>
        public string PrivateClientUserInputSG_Url = "";

        private const string ProductKey = "SOFTWARE\\OBSAZA\\OmniStore\\Product";
        private const string BaseKey = "Software\\OBSAZA\\OmniStore\\LorraVel";
        private string passSslErrorHost;

        /// <summary>The helper of the product installed in workFolder; "" means the calling program's own folder.</summary>
        public static PublicFunction GetPF(string key, string workFolder)
        {
            if (string.IsNullOrEmpty(workFolder)) workFolder = AppDomain.CurrentDomain.BaseDirectory;
            return new PublicFunction(workFolder);
        }

        protected PublicFunction(string workFolder)
        {
            WorkFolder = workFolder.EndsWith("\\") || workFolder.EndsWith("/") ? workFolder : workFolder + "\\";
            ProductName = FindProductName(WorkFolder);
            try
            {
                using (RegistryKey productKey = Registry.CurrentUser.OpenSubKey(GetRealProductCurrentUserRegPath(BaseKey)))
                    if (productKey != null) PrivateClientUserInputSG_Url = (string)productKey.GetValue("UserInputSG", "");
            }
            catch { }
        }

        /// <summary>The product whose install folder is folder, compared lower-cased with a trailing "\"; the last match wins.</summary>
        private static string FindProductName(string folder)
        {
            string found = "";
            string mine = Normalise(folder);
            foreach (string view in new[] { ProductKey, "SOFTWARE\\Wow6432Node\\OBSAZA\\OmniStore\\Product" })
            {
                try
                {
                    using (RegistryKey key = Registry.LocalMachine.OpenSubKey(view, false))
                    {
                        if (key == null) continue;
                        foreach (string name in key.GetValueNames())
                            if (Normalise(key.GetValue(name, "").ToString()) == mine) found = name;
                    }
                }
                catch { }
                if (found != "") break;
            }
            return found;
        }

        private static string Normalise(string folder)
        {
            string f = folder.Replace('/', '\\').ToLower(CultureInfo.CurrentCulture);
            return f.EndsWith("\\") ? f : f + "\\";
        }

        /// <summary>The per-user key of this product: ...\OmniStore\LorraVel becomes ...\OmniStore\&lt;product&gt;.</summary>
        public string GetRealProductCurrentUserRegPath(string RegPath)
        {
            string tmp = RegPath;
            string HomeRegPath = "software\\obsaza\\omnistore";
            if (ProductName.Length != 0)
            {
                if (RegPath.ToLower(CultureInfo.InvariantCulture).IndexOf(HomeRegPath + "\\" + ProductName) >= 0) tmp = RegPath;
                else if (RegPath.ToLower(CultureInfo.InvariantCulture).IndexOf(HomeRegPath + "\\lorravel") >= 0) tmp = RegPath.ToLower(CultureInfo.InvariantCulture).Replace(HomeRegPath + "\\lorravel", HomeRegPath + "\\" + ProductName);
                else tmp = RegPath.ToLower(CultureInfo.InvariantCulture).Replace(HomeRegPath, HomeRegPath + "\\" + ProductName);
            }
            return tmp;
        }

        /// <summary>
        /// Lets HTTPS requests to a server whose certificate does not check out go ahead: those to
        /// host (a URL or host[:port]), or, with "", those to any server.
        /// </summary>
        public void SetPassSslError(string host)
        {
            passSslErrorHost = host ?? "";
            ServicePointManager.ServerCertificateValidationCallback = PassSslError;
        }

        private bool PassSslError(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors errors)
        {
            if (errors == SslPolicyErrors.None || passSslErrorHost == "") return true;
            HttpWebRequest request = sender as HttpWebRequest;
            if (request == null) return false;
            string host = passSslErrorHost.ToLowerInvariant();
            int scheme = host.IndexOf("://");
            if (scheme >= 0) host = host.Substring(scheme + 3);
            host = host.TrimEnd('/');
            return request.RequestUri.Authority.ToLowerInvariant() == host || request.RequestUri.Host.ToLowerInvariant() == host;
        }
    }
}
