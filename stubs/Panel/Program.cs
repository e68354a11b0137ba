// Stands in for the panel program's sign-in, which the sync program (004_RalvoRio) expects to have
// run before it starts. Given the product, the program's folder, an account, its password, a sync
// folder and the service's address, it writes what the program reads at start:
//   HKLM SOFTWARE\OBSAZA\OmniStore\Product: <product> = program folder, and WORKID, PNAME, PFNAME, SNAME\<product>;
//   HKCU Software\OBSAZA\OmniStore\<product>: CurrentUser, USERID, USERPASSWORD (the MD5 hex of the
//     password, which the program sends as hashpwd), servicePortalURL, serviceGatewayURL "" (the
//     program asks the portal for the gateway at its first sign-in and keeps it there), and
//     <account>\BackupSetting\MySyncFolderPath;
// and creates the sync folder. USERID and USERPASSWORD are stored as the program's RegistryDecode
// reads them: "Encrypt:" + the value encrypted with the built-in key, then with the PC id.
// A home-cloud sign-in (--access-code) also stores the area's access code (accesscode, stored the
// same way) and the home server the user typed: UserInputSG = the service's address, HCSSLPort = its port.
//
//   mono Panel.exe --product NAME --program-folder DIR --account ID --password PASSWORD
//                  --sync-folder DIR --service URL [--workid ID] [--full-name NAME] [--access-code CODE]
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Microsoft.Win32;
using Obsaza.Utility;

namespace Panel
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            Dictionary<string, string> o = new Dictionary<string, string>();
            for (int i = 0; i + 1 < args.Length; i += 2) o[args[i]] = args[i + 1];
            string[] required = { "--product", "--program-folder", "--account", "--password", "--sync-folder", "--service" };
            foreach (string name in required)
                if (!o.ContainsKey(name))
                {
                    Console.Error.WriteLine("usage: Panel.exe --product NAME --program-folder DIR --account ID --password PASSWORD --sync-folder DIR --service URL [--workid ID] [--full-name NAME] [--access-code CODE]");
                    return 2;
                }
            string product = o["--product"];
            SignIn(product, Path.GetFullPath(o["--program-folder"]), o.ContainsKey("--workid") ? o["--workid"] : product,
                o.ContainsKey("--full-name") ? o["--full-name"] : product, o["--account"], o["--password"],
                Path.GetFullPath(o["--sync-folder"]), o["--service"]);
            if (o.ContainsKey("--access-code"))
                using (RegistryKey user = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\" + product))
                {
                    user.SetValue("accesscode", Stored(o["--access-code"], PcId()));
                    user.SetValue("UserInputSG", o["--service"]);
                    user.SetValue("HCSSLPort", new Uri(o["--service"]).Port.ToString());
                    user.Flush();
                }
            return 0;
        }

        public static void SignIn(string product, string programFolder, string workID, string fullName,
            string account, string password, string syncFolder, string service)
        {
            // Each key is written out at once (Flush): Mono writes a closed key out a few seconds later, over what
            // another handle of it (the program's, in the same process) wrote meanwhile.
            using (RegistryKey products = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\OBSAZA\OmniStore\Product"))
            {
                products.SetValue(product, programFolder);
                products.Flush();
                using (RegistryKey k = products.CreateSubKey("WORKID")) { k.SetValue(product, workID); k.Flush(); }
                using (RegistryKey k = products.CreateSubKey("PNAME")) { k.SetValue(product, Path.GetFileName(typeof(Program).Assembly.Location)); k.Flush(); }
                using (RegistryKey k = products.CreateSubKey("PFNAME")) { k.SetValue(product, fullName); k.Flush(); }
                using (RegistryKey k = products.CreateSubKey("SNAME")) { k.SetValue(product, "RalvoRio.exe"); k.Flush(); }
            }

            string pcid = PcId();
            using (RegistryKey user = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\" + product))
            {
                user.SetValue("CurrentUser", account);
                user.SetValue("USERID", Stored(account, pcid));
                user.SetValue("USERPASSWORD", Stored(Md5Hex(password), pcid));
                user.SetValue("servicePortalURL", service);
                user.SetValue("serviceGatewayURL", "");
                user.Flush();
                using (RegistryKey setting = user.CreateSubKey(account + @"\BackupSetting"))
                {
                    setting.SetValue("MySyncFolderPath", syncFolder);
                    setting.Flush();
                }
            }
            Directory.CreateDirectory(syncFolder);
        }

        /// <summary>The PC id the program computes (Form1.GetPcId): "" where WMI is not there.</summary>
        public static string PcId()
        {
            try
            {
                return SelriNex.Utility.WmiHandler.GetPcId();
            }
            catch
            {
                return "";
            }
        }

        public static string Stored(string value, string pcid)
        {
            SimpleEncrypt enc = new SimpleEncrypt();
            return "Encrypt:" + enc.StringEncrypt(enc.StringEncrypt(value), pcid);
        }

        private static string Md5Hex(string password)
        {
            using (MD5 md5 = MD5.Create())
            {
                StringBuilder hex = new StringBuilder();
                foreach (byte b in md5.ComputeHash(Encoding.UTF8.GetBytes(password))) hex.Append(b.ToString("x2"));
                return hex.ToString();
            }
        }
    }
}
