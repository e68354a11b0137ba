using System;
using System.Diagnostics;
using System.IO;
using System.Xml;
using System.Windows.Forms;
using System.Threading;
using Microsoft.Win32;

namespace RalvoRioTests
{
    /// <summary>
    /// A product name and folders unique to this run, and the removal of what the panel stand-in
    /// wrote for it (the HKLM entry is shared by every run on the machine). Start runs the program
    /// in this process as Main does (Form1's Load and init) for the product signed in at a service;
    /// its timers are held, so a test runs each tick itself (Tick).
    /// </summary>
    internal sealed class SignedInProduct : IDisposable
    {
        public readonly string Name = "RalvoRio004T" + Guid.NewGuid().ToString("N").Substring(0, 8);
        // Lower case: the program lower-cases paths before it tests them, and Linux file names keep case.
        public readonly string Root = Path.Combine(Path.GetTempPath(), "ralvorio004-" + Guid.NewGuid().ToString("N").Substring(0, 8));
        public const string Account = "user004";
        public const string Password = "secret004";
        public RalvoRio.Form1 Form;
        /// <summary>Whether the program finds its sample files (MySyncFolderSample) for an empty sync folder.</summary>
        public bool Sample;

        public string SyncFolder { get { return Path.Combine(Root, "mysyncfolder"); } }

        // A run that was killed leaves its product entry for the test host's folder, which the
        // program would find first: such entries go before this run's products are signed in.
        static SignedInProduct()
        {
            using (RegistryKey products = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\OBSAZA\OmniStore\Product"))
                if (products != null)
                    foreach (string name in products.GetValueNames())
                        if (name.StartsWith("RalvoRio004T")) new SignedInProduct(name).Dispose();
        }

        public SignedInProduct() { }

        private SignedInProduct(string name) { Name = name; }

        // The test run's own output folder, RalvoRio's files with it (the runner may load the assemblies from shadow copies).
        public static string ProgramFolder { get { return Path.GetDirectoryName(new Uri(typeof(RalvoRio.Form1).Assembly.CodeBase).LocalPath); } }

        /// <summary>
        /// Signs the account in with the panel stand-in and runs Form1's Load and init. The program's
        /// folder is the test host's here, without LANGUAGE: its strings are then loaded from
        /// languageFolder (RalvoRio's own by default) by LoadLanguageString, as init does when Load found none.
        /// </summary>
        public RalvoRio.Form1 Start(string service, string account, string password = Password, string languageFolder = null)
        {
            Panel.Program.SignIn(Name, Application.StartupPath, Name, Name, account, password, SyncFolder, service);
            Form = new RalvoRio.Form1();
            Reflect.Call(Form, "Form1_Load", null, EventArgs.Empty);
            Hold();
            Reflect.Set(Form, "programPath", languageFolder ?? ProgramFolder);
            Reflect.Set(Form, "languageString", null);
            Reflect.Call(Form, "LoadLanguageString");
            // Then a folder without MySyncFolderSample, unless the test asks for the sample: the watcher's
            // uploads of the sample files and a scan run at once can wait on each other for good (the
            // program's first scan comes 30 s after the sign-in).
            if (languageFolder == null && !Sample) Reflect.Set(Form, "programPath", Root);
            return Form;
        }

        /// <summary>The HOME of the programs that Mono starts: their registry, settings and logs are kept under it.</summary>
        public string Home { get { return Path.Combine(Root, "home"); } }

        /// <summary>Starts a program with mono, as the README does, under Home.</summary>
        public Process Mono(string exe, string arguments)
        {
            Xunit.Assert.False(string.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")), "run the tests under xvfb-run -a");
            ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + exe + "\" " + arguments);
            start.UseShellExecute = false;
            start.WorkingDirectory = Path.GetDirectoryName(exe);
            start.EnvironmentVariables["HOME"] = Home;
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            return Process.Start(start);
        }

        /// <summary>A value of the program's registry as Mono keeps it in the HOME's files; null while it is not written out.</summary>
        public string Stored(string key, string name)
        {
            string file = Path.Combine(Home, ".mono", "registry", "CurrentUser", "software", "obsaza", "omnistore", Name.ToLowerInvariant(), key, "values.xml");
            if (!File.Exists(file)) return null;
            XmlDocument doc = new XmlDocument { XmlResolver = null };
            // The program rewrites the file as its values change: a read meanwhile is tried again.
            for (int attempt = 0; ; attempt++)
                try { doc.Load(file); break; }
                catch (XmlException) { if (attempt == 20) return null; Thread.Sleep(50); }
            XmlNode value = doc.SelectSingleNode("values/value[@name='" + name + "']");
            return value == null ? null : value.InnerText;
        }

        /// <summary>The BulkProcess that init made and the tick signed in.</summary>
        public object Sync { get { return Reflect.Get(Form, "syncProcess1"); } }

        /// <summary>
        /// Runs one tick of a timer of the program: "tickTimer", "syncScanTimer" or "backupScanTimer".
        /// The sync folder's watcher (which the first tick sets up) is kept off: its events are no
        /// test's subject, and its threads would race the tick's for Mono's registry keys (closing a
        /// key there ends every other open handle of it in the process).
        /// </summary>
        public void Tick(string timer)
        {
            Reflect.Call(Form, timer + "_Tick", null, null);
            Hold();
        }

        private void Hold()
        {
            foreach (string timer in new[] { "tickTimer", "syncScanTimer", "backupScanTimer" })
                ((System.Timers.Timer)Reflect.Get(Form, timer)).Stop();
            FileSystemWatcher watcher = (FileSystemWatcher)Reflect.Get(Form, "fsw");
            if (watcher != null) watcher.EnableRaisingEvents = false;
        }

        /// <summary>A value under the product's user key (sub "" is the base key), read as the program left it.</summary>
        public string Value(string sub, string name)
        {
            string path = @"Software\OBSAZA\OmniStore\" + Name + (sub == "" ? "" : @"\" + sub);
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(path))
                return key == null ? null : key.GetValue(name) as string;
        }

        /// <summary>The values of a key under the product's user key, by name.</summary>
        public System.Collections.Generic.Dictionary<string, string> Values(string sub)
        {
            System.Collections.Generic.Dictionary<string, string> values = new System.Collections.Generic.Dictionary<string, string>();
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(@"Software\OBSAZA\OmniStore\" + Name + @"\" + sub))
                if (key != null)
                    foreach (string name in key.GetValueNames()) values[name] = key.GetValue(name) as string;
            return values;
        }

        public void Dispose()
        {
            if (Form != null)
            {
                Hold();
                Form.Dispose();
            }
            using (RegistryKey products = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\OBSAZA\OmniStore\Product", true))
                if (products != null)
                {
                    // Written out at once, as the panel stand-in does: Mono writes a closed key out a few seconds
                    // later, over what another handle of it (the next test's sign-in) wrote meanwhile.
                    products.DeleteValue(Name, false);
                    products.Flush();
                    foreach (string sub in new[] { "WORKID", "PNAME", "PFNAME", "SNAME" })
                        using (RegistryKey k = products.OpenSubKey(sub, true))
                            if (k != null) { k.DeleteValue(Name, false); k.Flush(); }
                }
            // The program's own threads (a backup, an upload) may still hold a key of the tree: the user key of
            // this run's unique product is left behind when they do.
            for (int attempt = 0; attempt < 3; attempt++)
                try
                {
                    using (RegistryKey omni = Registry.CurrentUser.OpenSubKey(@"Software\OBSAZA\OmniStore", true))
                        if (omni != null) omni.DeleteSubKeyTree(Name, false);
                    break;
                }
                catch (Exception) { System.Threading.Thread.Sleep(500); }
            // The program keeps its mirror records under "<drive>:\aws\<work id>", which is "/:/aws/..." here.
            foreach (string dir in new[] { Root, "/:/aws/" + Name, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Name) })
                try
                {
                    if (Directory.Exists(dir)) Directory.Delete(dir, true);
                }
                catch (IOException) { }
        }
    }
}
