/*
 * Tests the mirror records that BulkProcess keeps for each parent folder. Each test builds one
 * BulkProcess by reflection and points it at its own temporary mirror folder. Set and Get wrap
 * setMirrorValue and getMirrorValue, which take a section name and an item's full path. The tests
 * check the files these calls leave, the value Form1 reads back from them, and how renameMirror
 * and deleteMirror act on whole folder trees.
 */
using System;
using System.IO;
using System.Text;
using Microsoft.Win32;
using Obsaza.Utility;
using Xunit;

namespace RalvoRioTests
{
    /// <summary>
    /// The mirror records (INI files under the mirror folder, one per parent folder) as BulkProcess
    /// writes, reads, deletes and moves them, and as Form1 reads them.
    /// </summary>
    [Collection("registry")]
    public class MirrorTests : IDisposable
    {
        /// <summary>
        /// A fresh eight-hex-digit suffix for each test instance keeps runs from sharing records;
        /// Dispose deletes this folder.
        /// </summary>
        private readonly string mirror = Path.Combine(Path.GetTempPath(), "ralvorio004-mirror-" + Guid.NewGuid().ToString("N").Substring(0, 8));
        private readonly object process;

        public MirrorTests()
        {
            object data = Reflect.New("RalvoRio.Lorravel.OverBulkProcessData");
            process = Reflect.New("RalvoRio.Lorravel.BulkProcess", data, new RalvoRio.Lorravel.ServerURL());
            // All three fields are set before any mirror call: the record file name begins with
            // userID, and changing PCFolderID makes lookups come back empty, as the first test
            // shows.
            Reflect.Set(process, "mirrorFolderPath", mirror);
            Reflect.Set(process, "PCFolderID", "1001");
            Reflect.Set(process, "userID", "user004");
        }

        /// <summary>
        /// setMirrorValue returns an empty string when it stores the value, which the tests assert.
        /// </summary>
        private string Set(string section, string path, string value) { return (string)Reflect.Call(process, "setMirrorValue", section, path, value); }
        private string Get(string section, string path) { return (string)Reflect.Call(process, "getMirrorValue", section, path); }

        [Fact]
        public void ValuesAreKeptPerItemAndReadByForm1()
        {
            // The name holds '=' and brackets, which the record escapes (a=[1].txt is stored under
            // the key a*?*<1*>.txt), yet Get still finds it by the plain path.
            Assert.Equal("", Set("FILE_ID", @"D:\Docs\a=[1].txt", "77"));
            Assert.Equal("", Set("FOLDER_ID", @"D:\Docs\Sub", "78"));

            Assert.Equal("77", Get("FILE_ID", @"D:\Docs\a=[1].txt"));
            Assert.Equal("", Get("FILE_ID", @"D:\Docs\b.txt"));
            // The record for D:\Docs lies under mirror/D/Docs with the drive colon dropped,
            // written as UTF-16 text.
            string info = File.ReadAllText(mirror + @"/D/Docs/.awo/user004_-10000_info.eeesync", Encoding.Unicode);
            Assert.Contains(@"PATHKEY=D:\Docs\", info);
            Assert.Contains("a*?*<1*>.txt=77", info);

            RalvoRio.Form1 form = new RalvoRio.Form1();
            Reflect.Set(form, "mirrorFolderPath", mirror);
            Reflect.Set(form, "PCFolderID", "1001");
            Reflect.Set(form, "userID", "user004");
            // Form1's getMirrorValue, with its extra false argument, reads the record that
            // BulkProcess wrote, given the same three fields.
            Assert.Equal("78", Reflect.Call(form, "getMirrorValue", "FOLDER_ID", @"D:\Docs\Sub", false));

            Set("FILE_ID", @"D:\Docs\a=[1].txt", "");
            Assert.Equal("", Get("FILE_ID", @"D:\Docs\a=[1].txt"));
            Reflect.Set(process, "PCFolderID", "NOT_EXIST");
            Assert.Equal("", Get("FOLDER_ID", @"D:\Docs\Sub"));
        }

        [Fact]
        public void LongParentPathsAreShortenedThroughCrc32()
        {
            // 0xCBF43926 is the standard CRC-32 check value for the ASCII digits 1 to 9.
            Assert.Equal(0xCBF43926u, CRC32.CalcCRC32Byte(Encoding.ASCII.GetBytes("123456789")));
            string parent = @"D:\" + new string('L', 120) + @"\" + new string('m', 40);
            string key = parent.Replace(":", "");
            // Dropping the colon turns the 164-character parent into a 163-character key; its
            // first 100 characters (D\ and 98 L's), lower-cased and hashed as UTF-16, give the CRC
            // number, followed by '_' and the remaining 63 (22 L's, a backslash, 40 m's).
            string shortened = CRC32.CalcCRC32Byte(Encoding.Unicode.GetBytes(key.Substring(0, 100).ToLower())) + "_" + key.Substring(100);

            Set("FILE_ID", parent + @"\x.txt", "9");

            Assert.True(File.Exists(mirror + "/" + shortened.Replace('\\', '/') + "/.awo/user004_-10000_info.eeesync"));
            Assert.Equal("9", Get("FILE_ID", parent + @"\x.txt"));
        }

        [Fact]
        public void DeleteAndRenameActOnTheFolderAndItsSubfolders()
        {
            Set("FILE_ID", @"D:\A\x.txt", "7");
            Set("FILE_ID", @"D:\A\S\y.txt", "8");
            Set("FILE_ID", @"D:\C\z.txt", "6");

            // The rename carries the records of D:\A and of its subfolder S, while D:\C stays put.
            Reflect.Call(process, "renameMirror", @"D:\A", @"D:\B");
            Assert.Equal("", Get("FILE_ID", @"D:\A\x.txt"));
            Assert.Equal("7", Get("FILE_ID", @"D:\B\x.txt"));
            Assert.Equal("8", Get("FILE_ID", @"D:\B\S\y.txt"));

            // deleteMirror returns "1" for an existing tree and also for a path that never had
            // records.
            Assert.Equal("1", Reflect.Call(process, "deleteMirror", @"D:\B"));
            Assert.Equal("", Get("FILE_ID", @"D:\B\x.txt"));
            Assert.Equal("", Get("FILE_ID", @"D:\B\S\y.txt"));
            Assert.Equal("6", Get("FILE_ID", @"D:\C\z.txt"));
            Assert.Equal("1", Reflect.Call(process, "deleteMirror", @"D:\Never"));
        }

        [Fact]
        public void ARecordMadeBeforeTheFileWasThere_IsFoundByTheListedPath()
        {
            // A download records the file under the path it builds, before the file is there; a
            // later scan reads it under the path the folder listing gives ('/' between names under Mono).
            string folder = mirror + "-items";
            Directory.CreateDirectory(Path.Combine(folder, "sub"));
            try
            {
                Set("FILE_ID", folder + @"\sub\a.txt", "5");
                File.WriteAllText(Path.Combine(folder, "sub", "a.txt"), "x");

                Assert.Equal("5", Get("FILE_ID", Assert.Single(Directory.GetFiles(folder + @"\sub"))));
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }

        public void Dispose()
        {
            if (Directory.Exists(mirror)) Directory.Delete(mirror, true);
            // BulkProcess opens (so creates) the base user key when no product names this folder.
            using (RegistryKey omni = Registry.CurrentUser.OpenSubKey(@"Software\OBSAZA\OmniStore", true))
            {
                bool empty;
                // The key is deleted only when it exists and holds no values or subkeys, so a key
                // that carries data is left alone.
                using (RegistryKey key = omni.OpenSubKey("LorraVel")) empty = key != null && key.ValueCount == 0 && key.SubKeyCount == 0;
                if (empty) omni.DeleteSubKey("LorraVel", false);
            }
        }
    }
}
