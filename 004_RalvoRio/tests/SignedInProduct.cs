using System;
using System.IO;
using Microsoft.Win32;

namespace RalvoRioTests
{
    /// <summary>
    /// A product name and folders unique to this run, and the removal of what the panel stand-in
    /// wrote for it (the HKLM entry is shared by every run on the machine).
    /// </summary>
    internal sealed class SignedInProduct : IDisposable
    {
        public readonly string Name = "RalvoRio004T" + Guid.NewGuid().ToString("N").Substring(0, 8);
        // Lower case: the program lower-cases paths before it tests them, and Linux file names keep case.
        public readonly string Root = Path.Combine(Path.GetTempPath(), "ralvorio004-" + Guid.NewGuid().ToString("N").Substring(0, 8));
        public const string Account = "user004";
        public const string Password = "secret004";

        public string SyncFolder { get { return Path.Combine(Root, "mysyncfolder"); } }

        public void Dispose()
        {
            using (RegistryKey products = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\OBSAZA\OmniStore\Product", true))
                if (products != null)
                {
                    products.DeleteValue(Name, false);
                    foreach (string sub in new[] { "WORKID", "PNAME", "PFNAME", "SNAME" })
                        using (RegistryKey k = products.OpenSubKey(sub, true))
                            if (k != null) k.DeleteValue(Name, false);
                }
            using (RegistryKey omni = Registry.CurrentUser.OpenSubKey(@"Software\OBSAZA\OmniStore", true))
                if (omni != null) omni.DeleteSubKeyTree(Name, false);
            // The program keeps its mirror records under "<drive>:\aws\<work id>", which is "/:/aws/..." here.
            foreach (string dir in new[] { Root, "/:/aws/" + Name })
                if (Directory.Exists(dir)) Directory.Delete(dir, true);
        }
    }
}
