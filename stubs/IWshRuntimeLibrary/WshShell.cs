// Stands in for the Windows Script Host object model (the COM type library IWshRuntimeLibrary),
// of which 004_RalvoRio uses only the shortcut: WshShellClass.CreateShortcut and IWshShortcut's
// TargetPath, Description, IconLocation and Save. Save writes a shell link (.lnk) file in the
// documented Shell Link binary format: header, link info with the target's local path, the
// description and the icon location.
using System;
using System.IO;
using System.Text;

namespace IWshRuntimeLibrary
{
    public interface IWshShortcut
    {
        string TargetPath { get; set; }
        string Description { get; set; }
        /// <summary>"path" or "path,index".</summary>
        string IconLocation { get; set; }
        void Save();
    }

    public class WshShellClass
    {
        /// <summary>A shortcut to be saved at pathLink; as in COM, the result is cast to IWshShortcut.</summary>
        public object CreateShortcut(string pathLink)
        {
            return new WshShortcut(pathLink);
        }
    }

    internal class WshShortcut : IWshShortcut
    {
        private const int HasLinkInfo = 0x2, HasName = 0x4, HasIconLocation = 0x40, IsUnicode = 0x80;
        private static readonly Guid LinkClsid = new Guid("00021401-0000-0000-C000-000000000046");

        private readonly string path;

        public WshShortcut(string pathLink)
        {
            path = pathLink;
        }

        public string TargetPath { get; set; } = "";
        public string Description { get; set; } = "";
        public string IconLocation { get; set; } = "";

        public void Save()
        {
            string icon = IconLocation ?? "";
            int iconIndex = 0;
            int comma = icon.LastIndexOf(',');
            if (comma > 0 && int.TryParse(icon.Substring(comma + 1), out iconIndex)) icon = icon.Substring(0, comma);
            string target = TargetPath ?? "";
            bool isFolder = Directory.Exists(target);

            int flags = HasLinkInfo | IsUnicode;
            if (!string.IsNullOrEmpty(Description)) flags |= HasName;
            if (icon != "") flags |= HasIconLocation;

            MemoryStream ms = new MemoryStream();
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(0x4C);
            w.Write(LinkClsid.ToByteArray());
            w.Write(flags);
            w.Write(isFolder ? 0x10 : 0x20);
            long now = DateTime.Now.ToFileTime();
            w.Write(now); w.Write(now); w.Write(now);
            w.Write(isFolder || !File.Exists(target) ? 0 : (int)new FileInfo(target).Length);
            w.Write(iconIndex);
            w.Write(1);              // show normal
            w.Write((short)0);       // no hot key
            w.Write((short)0); w.Write(0); w.Write(0);

            // LinkInfo: a volume id, then the local base path in ANSI and in UTF-16.
            byte[] ansiPath = Encoding.ASCII.GetBytes(target + "\0");
            byte[] unicodePath = Encoding.Unicode.GetBytes(target + "\0");
            const int headerSize = 0x24, volumeIdSize = 0x11;
            int localBasePath = headerSize + volumeIdSize;
            int suffix = localBasePath + ansiPath.Length;
            int unicodeBasePath = suffix + 1;
            int unicodeSuffix = unicodeBasePath + unicodePath.Length;
            w.Write(unicodeSuffix + 2);
            w.Write(headerSize);
            w.Write(1);              // VolumeIDAndLocalBasePath
            w.Write(headerSize);
            w.Write(localBasePath);
            w.Write(0);
            w.Write(suffix);
            w.Write(unicodeBasePath);
            w.Write(unicodeSuffix);
            w.Write(volumeIdSize);
            w.Write(3);              // fixed drive
            w.Write(0);
            w.Write(0x10);
            w.Write((byte)0);        // empty volume label
            w.Write(ansiPath);
            w.Write((byte)0);
            w.Write(unicodePath);
            w.Write((short)0);

            if ((flags & HasName) != 0) WriteString(w, Description);
            if ((flags & HasIconLocation) != 0) WriteString(w, icon);
            w.Write(0);              // terminal block
            File.WriteAllBytes(path, ms.ToArray());
        }

        private static void WriteString(BinaryWriter w, string s)
        {
            w.Write((short)s.Length);
            w.Write(Encoding.Unicode.GetBytes(s));
        }
    }
}
