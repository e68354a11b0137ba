// Stands in for the shell-extension framework (LogicNP.EZShellExtensions): the menu and the event
// arguments a context-menu extension gets from it. Only the members 002_ElraTec uses.
using System;
using System.Collections.Generic;
using System.Drawing;

namespace LogicNP.EZShellExtensions
{
    /// <summary>A context menu: the file manager's own items followed by those extensions add.</summary>
    public class ShellMenu
    {
        private readonly List<ShellMenuItem> items = new List<ShellMenuItem>();

        public int ItemCount { get { return items.Count; } }

        /// <summary>The item at index; an index outside the menu throws ArgumentOutOfRangeException.</summary>
        public ShellMenuItem GetItem(int index) { return items[index]; }

        public ShellMenuItem AddItem(string caption) { return AddItem(caption, "", ""); }

        public ShellMenuItem AddItem(string caption, string verb, string helpText)
        {
            ShellMenuItem item = new ShellMenuItem(caption, verb, helpText);
            items.Add(item);
            return item;
        }

        public void RemoveItem(int index) { items.RemoveAt(index); }
    }

    public class ShellMenuItem
    {
        public string Caption { get; private set; }
        public string Verb { get; private set; }
        public string HelpText { get; private set; }
        public bool Separator { get; set; }
        public bool Enabled { get; set; }
        public object Tag { get; set; }
        public Bitmap Bitmap { get; private set; }
        public ShellMenu SubMenu { get; private set; }

        internal ShellMenuItem(string caption, string verb, string helpText)
        {
            Caption = caption;
            Verb = verb;
            HelpText = helpText;
            Enabled = true;
        }

        /// <summary>An item with a submenu opens it instead of running a verb.</summary>
        public bool HasSubMenu
        {
            get { return SubMenu != null; }
            set { SubMenu = value ? SubMenu ?? new ShellMenu() : null; }
        }

        public void SetBitmap(Bitmap bitmap) { Bitmap = bitmap; }
    }

    public class GetMenuitemsEventArgs : EventArgs
    {
        /// <summary>The menu to add items to.</summary>
        public ShellMenu Menu { get; private set; }
        /// <summary>The CMF_ flags the file manager asked with (0x800 = for a default verb only).</summary>
        public int Flags { get; private set; }
        /// <summary>How many items the file manager had put in the menu before the extension.</summary>
        public int ReservedMenuItemCount { get; private set; }

        public GetMenuitemsEventArgs(ShellMenu menu, int flags, int reservedMenuItemCount)
        {
            Menu = menu;
            Flags = flags;
            ReservedMenuItemCount = reservedMenuItemCount;
        }
    }

    public class ExecuteItemEventArgs : EventArgs
    {
        public ShellMenuItem MenuItem { get; private set; }

        public ExecuteItemEventArgs(ShellMenuItem menuItem) { MenuItem = menuItem; }
    }

    /// <summary>The file-system objects an extension is for ("*", "Directory", "AllFileSystemObjects", ".txt", ...).</summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
    public class TargetExtensionAttribute : Attribute
    {
        public string Extension { get; private set; }
        public bool IsProgID { get; private set; }

        public TargetExtensionAttribute(string extension, bool isProgID)
        {
            Extension = extension;
            IsProgID = isProgID;
        }
    }
}
