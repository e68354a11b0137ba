/*
 * Each public call takes one process-wide lock, reads the whole file into a list of lines, and
 * locates the section and key by index in that list. A write then rewrites the whole file.
 * Sections run from their bracketed header to the next header, and the key lookups only scan
 * inside that range.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace Obsaza.Utility
{
    /// <summary>
    /// An INI file read and written in managed code, the way the profile-string calls of the system
    /// treat it: sections and keys match without regard to case, a missing value reads as "", writing
    /// a null value removes the key. A file that starts with the UTF-16LE mark (FF FE) is read and
    /// written as UTF-16LE, as the mirror files are; any other file as UTF-8. Each call is whole,
    /// as those calls are: the threads of a process read and write one at a time.
    /// </summary>
    public class IniFile
    {
        /// <summary>
        /// Static, so a single lock covers every instance, even those with different paths.
        /// </summary>
        private static readonly object gate = new object();
        public string path;

        public IniFile(string INIPath)
        {
            path = INIPath;
        }

        public string IniReadValue(string Section, string Key)
        {
            lock (gate) return ReadValue(Section, Key);
        }

        private string ReadValue(string Section, string Key)
        {
            List<string> lines = ReadLines(out _);
            int at = FindKey(lines, FindSection(lines, Section), Key);
            // A missing section, a missing key and an empty value all read as "".
            if (at < 0) return "";
            string line = lines[at];
            // Everything after the first '=' is trimmed, so "a = b=c" reads as "b=c".
            return line.Substring(line.IndexOf('=') + 1).Trim();
        }

        public void IniWriteValue(string Section, string Key, string Value)
        {
            lock (gate) WriteValue(Section, Key, Value);
        }

        private void WriteValue(string Section, string Key, string Value)
        {
            Encoding encoding;
            List<string> lines = ReadLines(out encoding);
            int section = FindSection(lines, Section);
            int at = FindKey(lines, section, Key);
            if (Value == null)
            {
                // Removing a key that is absent returns without writing, so the file stays
                // untouched or stays missing.
                if (at < 0) return;
                lines.RemoveAt(at);
            }
            else if (at >= 0)
                lines[at] = Key + "=" + Value;
            else if (section >= 0)
            {
                // The new key goes after the section's last non-blank line, ahead of the blank
                // lines before the next header. For example, ["[A]","x=1","","[B]"] with y=2 for
                // A: end moves to 3, backs up to 2, and the result is
                // ["[A]","x=1","y=2","","[B]"].
                int end = section + 1;
                while (end < lines.Count && !IsSection(lines[end])) end++;
                while (end > section + 1 && lines[end - 1].Trim() == "") end--;
                lines.Insert(end, Key + "=" + Value);
            }
            else
            {
                // An absent section is appended at the end of the file, with its key.
                lines.Add("[" + Section + "]");
                lines.Add(Key + "=" + Value);
            }
            // Lines are joined with CRLF, with a closing CRLF. The encoding comes from ReadLines:
            // Encoding.Unicode writes its FF FE mark, so a UTF-16LE file keeps it and a file
            // created here starts UTF-16LE. Any other file is written as UTF-8 without a mark.
            File.WriteAllText(path, string.Join("\r\n", lines.ToArray()) + "\r\n", encoding);
        }

        public List<string> IniGetKeys(string Section)
        {
            lock (gate) return GetKeys(Section);
        }

        private List<string> GetKeys(string Section)
        {
            List<string> lines = ReadLines(out _);
            List<string> keys = new List<string>();
            int section = FindSection(lines, Section);
            if (section < 0) return keys;
            for (int i = section + 1; i < lines.Count && !IsSection(lines[i]); i++)
            {
                int eq = lines[i].IndexOf('=');
                // eq > 0 skips lines without '=' and lines that start with it. FindKey applies the
                // same rule.
                if (eq > 0) keys.Add(lines[i].Substring(0, eq).Trim());
            }
            return keys;
        }

        private List<string> ReadLines(out Encoding encoding)
        {
            encoding = Encoding.Unicode;
            if (!File.Exists(path)) return new List<string>();
            byte[] data = File.ReadAllBytes(path);
            string text;
            if (data.Length >= 2 && data[0] == 0xFF && data[1] == 0xFE)
                text = Encoding.Unicode.GetString(data, 2, data.Length - 2);
            else
            {
                encoding = new UTF8Encoding(false);
                text = Encoding.UTF8.GetString(data);
            }
            // CRLF is turned into LF before splitting. Trailing blank lines are dropped, so
            // repeated rewrites don't pile up empty lines.
            List<string> lines = new List<string>(text.Replace("\r\n", "\n").Split('\n'));
            while (lines.Count > 0 && lines[lines.Count - 1].Trim() == "") lines.RemoveAt(lines.Count - 1);
            return lines;
        }

        private static bool IsSection(string line)
        {
            string t = line.Trim();
            return t.StartsWith("[") && t.EndsWith("]");
        }

        private static int FindSection(List<string> lines, string section)
        {
            for (int i = 0; i < lines.Count; i++)
                if (IsSection(lines[i]) && string.Equals(lines[i].Trim().Trim('[', ']').Trim(), section, StringComparison.OrdinalIgnoreCase))
                    return i;
            return -1;
        }

        private static int FindKey(List<string> lines, int section, string key)
        {
            if (section < 0) return -1;
            for (int i = section + 1; i < lines.Count && !IsSection(lines[i]); i++)
            {
                int eq = lines[i].IndexOf('=');
                if (eq > 0 && string.Equals(lines[i].Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase))
                    return i;
            }
            return -1;
        }
    }
}
