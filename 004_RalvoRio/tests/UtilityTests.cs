/*
 * Checks two helpers of Obsaza.Utility: IniFile, whose writes, reads and deletes must keep the
 * encoding set by the file's first bytes and match section and key names whatever their case, and
 * SimpleBase64, which must be Base64 of the UTF-8 bytes in both directions.
 */
using System;
using System.IO;
using System.Text;
using Obsaza.Utility;
using Xunit;

namespace RalvoRioTests
{
    public class UtilityTests
    {
        [Theory]
        [InlineData(true)]    // the mirror files: created as FF FE, kept UTF-16LE
        [InlineData(false)]   // any other file is UTF-8
        public void IniFile_ReadsWritesAndDeletesInTheFilesEncoding(bool utf16)
        {
            string path = Path.Combine(Path.GetTempPath(), "ralvorio004-" + Guid.NewGuid().ToString("N") + ".ini");
            try
            {
                // The file starts empty (UTF-8) or as the UTF-16LE byte order mark FF FE alone.
                File.WriteAllBytes(path, utf16 ? new byte[] { 0xFF, 0xFE } : new byte[0]);
                IniFile ini = new IniFile(path);
                ini.IniWriteValue("FILE_ID", "a.txt", "1");
                ini.IniWriteValue("FILE_ID", "b.txt", "2");
                ini.IniWriteValue("PATHKEY", "PATHKEY", @"D:\Docs\");
                // Differs from the first write only in case, so a.txt ends up with "3" and no
                // second key appears.
                ini.IniWriteValue("file_id", "A.TXT", "3");
                // A null value deletes the key: it then reads as "" and IniGetKeys lists only
                // a.txt.
                ini.IniWriteValue("FILE_ID", "b.txt", null);

                // A second IniFile on the same path reads what the first one wrote to disk.
                IniFile again = new IniFile(path);
                Assert.Equal("3", again.IniReadValue("FILE_ID", "a.txt"));
                Assert.Equal("", again.IniReadValue("FILE_ID", "b.txt"));
                Assert.Equal(@"D:\Docs\", again.IniReadValue("PATHKEY", "PATHKEY"));
                Assert.Equal("a.txt", Assert.Single(again.IniGetKeys("FILE_ID")), StringComparer.OrdinalIgnoreCase);
                byte[] bytes = File.ReadAllBytes(path);
                Assert.Equal(utf16, bytes[0] == 0xFF && bytes[1] == 0xFE);
                // The two-byte mark is skipped before the UTF-16 text is decoded.
                Assert.Contains("[PATHKEY]", (utf16 ? Encoding.Unicode.GetString(bytes, 2, bytes.Length - 2) : Encoding.UTF8.GetString(bytes)));
            }
            finally
            {
                File.Delete(path);
            }
        }

        /// <summary>
        /// Each Chinese character is 3 bytes in UTF-8, so "中文.txt" is 10 bytes, which gives 16
        /// Base64 characters ending in "==".
        /// </summary>
        [Theory]
        [InlineData("", "")]
        [InlineData("MySyncFolder", "TXlTeW5jRm9sZGVy")]
        [InlineData("中文.txt", "5Lit5paHLnR4dA==")]
        [InlineData(@"D:\Docs\a b", "RDpcRG9jc1xhIGI=")]
        public void SimpleBase64_IsBase64OfUtf8BothWays(string text, string base64)
        {
            Assert.Equal(base64, SimpleBase64.Encode(text));
            Assert.Equal(text, SimpleBase64.Decode(base64));
        }
    }
}
