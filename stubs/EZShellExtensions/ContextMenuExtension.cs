// Stands in for the shell-extension framework (LogicNP.EZShellExtensions): the base class of a
// context-menu extension, its registration in the registry, and the framework's part between the
// file manager and the extension (hand over the selected paths, ask for the menu, run an item).
using System;
using Microsoft.Win32;

namespace LogicNP.EZShellExtensions
{
    public abstract class ContextMenuExtension
    {
        private const string Approved = "SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Shell Extensions\\Approved";

        /// <summary>The paths the file manager's menu is for.</summary>
        protected string[] TargetFiles = new string[0];

        protected virtual bool OnInitialize() { return true; }

        protected virtual void OnGetMenuItems(GetMenuitemsEventArgs e) { }

        protected virtual bool OnExecuteMenuItem(ExecuteItemEventArgs e) { return false; }

        /// <summary>Creates the extension class t for the file manager, as its COM server would.</summary>
        public static ContextMenuExtension Create(Type t)
        {
            return (ContextMenuExtension)Activator.CreateInstance(t);
        }

        /// <summary>
        /// The file manager asks for the menu of files: the extension gets the paths and, when it
        /// takes them (OnInitialize), adds its items to menu, which holds the file manager's own.
        /// </summary>
        public ShellMenu QueryContextMenu(string[] files, ShellMenu menu, int flags)
        {
            TargetFiles = (string[])files.Clone();
            if (OnInitialize()) OnGetMenuItems(new GetMenuitemsEventArgs(menu, flags, menu.ItemCount));
            return menu;
        }

        /// <summary>The user chose item; true when the extension ran it.</summary>
        public bool InvokeCommand(ShellMenuItem item)
        {
            return OnExecuteMenuItem(new ExecuteItemEventArgs(item));
        }

        /// <summary>
        /// Registers the class t as a COM server (CLSID\{guid}\InprocServer32) and as the context
        /// menu handler of each of its targets (&lt;target&gt;\shellex\ContextMenuHandlers\&lt;class&gt;),
        /// and approves it. Windows shows HKLM\SOFTWARE\Classes as HKEY_CLASSES_ROOT; Mono keeps
        /// them apart, so the classes keys are written to both.
        /// </summary>
        public static void RegisterExtension(Type t)
        {
            string clsid = t.GUID.ToString("B").ToUpperInvariant();
            foreach (string classes in ClassesRoots)
                {
                    RegistryKey root = classes == "" ? Registry.ClassesRoot : Registry.LocalMachine;
                    using (RegistryKey key = root.CreateSubKey(classes + "CLSID\\" + clsid))
                        key.SetValue("", t.FullName);
                    using (RegistryKey key = root.CreateSubKey(classes + "CLSID\\" + clsid + "\\InprocServer32"))
                    {
                        key.SetValue("", "mscoree.dll");
                        key.SetValue("ThreadingModel", "Apartment");
                        key.SetValue("Class", t.FullName);
                        key.SetValue("Assembly", t.Assembly.FullName);
                        key.SetValue("RuntimeVersion", t.Assembly.ImageRuntimeVersion);
                        key.SetValue("CodeBase", new Uri(t.Assembly.Location).AbsoluteUri);
                    }
                    foreach (string target in Targets(t))
                        using (RegistryKey key = root.CreateSubKey(classes + target + "\\shellex\\ContextMenuHandlers\\" + t.Name))
                            key.SetValue("", clsid);
                }
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(Approved))
                key.SetValue(t.GUID.ToString("B"), t.FullName);
        }

        /// <summary>Removes what RegisterExtension wrote.</summary>
        public static void UnRegisterExtension(Type t)
        {
            string clsid = t.GUID.ToString("B").ToUpperInvariant();
            foreach (string classes in ClassesRoots)
                {
                    RegistryKey root = classes == "" ? Registry.ClassesRoot : Registry.LocalMachine;
                    root.DeleteSubKeyTree(classes + "CLSID\\" + clsid, false);
                    foreach (string target in Targets(t))
                        root.DeleteSubKeyTree(classes + target + "\\shellex\\ContextMenuHandlers\\" + t.Name, false);
                }
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(Approved, true))
                if (key != null) key.DeleteValue(t.GUID.ToString("B"), false);
        }

        /// <summary>The classes keys under HKLM, and HKEY_CLASSES_ROOT itself ("").</summary>
        private static readonly string[] ClassesRoots = { "SOFTWARE\\Classes\\", "" };

        private static string[] Targets(Type t)
        {
            object[] attributes = t.GetCustomAttributes(typeof(TargetExtensionAttribute), true);
            string[] targets = new string[attributes.Length];
            for (int i = 0; i < attributes.Length; i++) targets[i] = ((TargetExtensionAttribute)attributes[i]).Extension;
            return targets;
        }
    }
}
