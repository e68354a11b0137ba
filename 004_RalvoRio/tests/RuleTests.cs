using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using Microsoft.Win32;
using Xunit;

namespace RalvoRioTests
{
    /// <summary>
    /// The rules the jobs rest on, run in this process as in JobTests against the cloud-service
    /// stand-in: the sign-in's handling of requesttoken's status, the browse reconciliation, the
    /// upload's resume and "already synced" paths, the download's length check.
    /// </summary>
    [Collection("registry")]
    public class RuleTests
    {
        private readonly CloudService service;

        public RuleTests(CloudService service)
        {
            this.service = service;
        }

        private static byte[] Bytes(int count)
        {
            return Enumerable.Range(0, count).Select(i => (byte)(i * 7)).ToArray();
        }

        private const string Reply = "<aaa><status>0</status><token>0123456789abcdef0123456789abcdef</token><inforelay>127.0.0.1:1</inforelay>"
            + "<webrelay>127.0.0.1:1</webrelay>{0}<package><display>Standard</display><maxfilesize>1024</maxfilesize><maxbackuppc>3</maxbackuppc></package></aaa>";

        /// <summary>
        /// requesttoken's answer, at the gateway an earlier sign-in kept, as the tick handles it.
        /// Status 2 (a wrong password) blanks the stored password; 20 (the password must be reset)
        /// blanks it and asks for the reset; any other failure (999, or a reply without a required
        /// element) keeps it for the next tick. The answers the stand-in does not give come as the
        /// stored reply the code takes in place of the request (its OpenID sign-in).
        /// </summary>
        [Theory]
        [InlineData("2", false, null)]
        [InlineData("20", false, "1")]
        [InlineData("999", true, null)]
        [InlineData("no filerelay", true, null)]
        [InlineData("all there", true, null)]
        public void RequestToken_StatusDecidesWhatTheTickKeeps(string answer, bool passwordKept, string needReset)
        {
            string account = answer == "20" ? CloudService.MustReset : service.Register().Id;
            using (SignedInProduct product = new SignedInProduct())
            {
                product.Start(service.Url, account, answer == "2" ? "wrong" : answer == "20" ? "x" : SignedInProduct.Password);
                Reflect.Set(product.Form, "serviceGatewayURL", service.Url);
                if (answer == "999" || answer == "no filerelay" || answer == "all there")
                {
                    Reflect.Set(product.Form, "PrivateOpenIDLogin", true);
                    Reflect.Set(product.Form, "PrivateOpenIDRequestTokenReturn", answer == "999" ? "<aaa><status>999</status></aaa>"
                        : string.Format(Reply, answer == "all there" ? "<filerelay>127.0.0.1:1</filerelay>" : ""));
                }
                product.Tick("tickTimer");

                Assert.Equal(answer == "all there" ? "VALID_TOKEN" : "EMPTY", Reflect.Get(product.Form, "stateAAA").ToString());
                Assert.Equal(passwordKept, product.Value("", "USERPASSWORD") != "");
                Assert.Equal(needReset, product.Value("", "NeedResetPassword"));
                Assert.Equal(answer == "all there", !string.IsNullOrEmpty(product.Value(account + @"\BackupSetting", "Token")));
            }
        }

        /// <summary>
        /// A later scan of a folder the service changed: a file renamed there is renamed here (and
        /// nothing goes back), one deleted there goes here, one deleted here while it was synced goes there.
        /// </summary>
        [Theory]
        [InlineData("renamed on the service")]
        [InlineData("deleted on the service")]
        [InlineData("deleted locally")]
        public void Browse_BringsTheFolderAndTheServiceTogether(string change)
        {
            CloudService.Client account = service.Register();
            string sync = account.SyncFolder;
            string id = account.Put(sync, "a.txt", Bytes(4), 1700000000);
            using (SignedInProduct product = new SignedInProduct())
            {
                product.Start(service.Url, account.Id);
                product.Tick("tickTimer");
                product.Tick("syncScanTimer");
                string a = Path.Combine(product.SyncFolder, "a.txt"), b = Path.Combine(product.SyncFolder, "b.txt");
                Assert.True(File.Exists(a));

                if (change == "renamed on the service") account.Rename(id, "b.txt");
                else if (change == "deleted on the service") account.Remove(id);
                else
                {
                    File.Delete(a);
                    account.Put(sync, "other.txt", Bytes(2));   // a change of the service's that the next scan follows
                }
                product.Tick("syncScanTimer");

                var there = account.Browse(sync);
                Assert.False(File.Exists(a));
                Assert.False(there.ContainsKey("a.txt"));
                Assert.Equal(change == "renamed on the service", File.Exists(b));
                if (change == "renamed on the service") Assert.Equal(id, there["b.txt"].Key);
                else Assert.False(there.ContainsKey("b.txt"));
            }
        }

        [Fact]
        public void Upload_ResumesFromTheOffsetTheServiceHolds()
        {
            CloudService.Client account = service.Register();
            byte[] bytes = Bytes(200000);
            using (SignedInProduct product = new SignedInProduct())
            {
                string big = Path.Combine(product.SyncFolder, "big.bin");
                product.Start(service.Url, account.Id);
                File.WriteAllBytes(big, bytes);
                Directory.CreateDirectory(Path.Combine(product.SyncFolder, "sub"));   // not empty: no sample files come in
                product.Tick("tickTimer");
                // An upload the program began before: the service holds its first 50000 bytes, the
                // program the transaction under the file's path and SHA-512.
                string tx = account.Begin(account.SyncFolder, "big.bin", bytes, 50000);
                string sha = CloudService.Hex(SHA512.Create().ComputeHash(bytes));
                string transaction = @"Software\OBSAZA\OmniStore\" + product.Name + @"\" + account.Id + @"\UploadTransaction\" + big.Replace('/', '_') + sha;
                using (RegistryKey key = Registry.CurrentUser.CreateSubKey(transaction)) { key.SetValue("TransID", tx); key.Flush(); }
                int inits = service.Count("/webrelay/initbinaryupload/");

                object result = Reflect.Call(product.Sync, "uploadFile", big, account.SyncFolder, false, false, true, false);

                Assert.True((bool)Reflect.Get(result, "UpoadOK"));
                Assert.Equal(inits + 1, service.Count("/webrelay/initbinaryupload/"));
                Assert.False(account.Pending(tx));
                Assert.Equal(bytes, File.ReadAllBytes(account.Blob(account.Browse(account.SyncFolder)["big.bin"].Key)));
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(transaction)) Assert.Null(key);
            }
        }

        [Fact]
        public void Upload_OfAFileTheServiceHasAlready_OnlyRecordsIt()
        {
            CloudService.Client account = service.Register();
            using (SignedInProduct product = new SignedInProduct())
            {
                string a = Path.Combine(product.SyncFolder, "a.txt");
                product.Start(service.Url, account.Id);
                File.WriteAllBytes(a, Bytes(30));
                File.SetLastWriteTimeUtc(a, new DateTime(2023, 11, 14, 22, 13, 20, DateTimeKind.Utc));
                string id = account.Put(account.SyncFolder, "a.txt", Bytes(30), 1700000000);
                product.Tick("tickTimer");
                int inits = service.Count("/webrelay/initbinaryupload/");

                object result = Reflect.Call(product.Sync, "uploadFile", a, account.SyncFolder, false, false, true, false);

                Assert.True((bool)Reflect.Get(result, "UpoadOK"));
                Assert.Equal(inits, service.Count("/webrelay/initbinaryupload/"));
                Assert.Equal(id, Reflect.Call(product.Sync, "getMirrorValue", "FILE_ID", a));
                Assert.Equal("1700000000", Reflect.Call(product.Sync, "getMirrorValue", "FILE_MODIFIEDTIME", a));
            }
        }

        [Fact]
        public void Download_ShorterThanTheListedSize_IsNotKept()
        {
            CloudService.Client account = service.Register();
            string id = account.Put(account.SyncFolder, "short.bin", Bytes(1000));
            File.WriteAllBytes(account.Blob(id), Bytes(600));
            using (SignedInProduct product = new SignedInProduct())
            {
                product.Start(service.Url, account.Id);
                product.Tick("tickTimer");
                int downloads = service.Count("/webrelay/directdownload/");
                product.Tick("syncScanTimer");

                string file = Path.Combine(product.SyncFolder, "short.bin");
                Assert.False(File.Exists(file));
                Assert.Equal("", Reflect.Call(product.Sync, "getMirrorValue", "FILE_ID", file));
                Assert.True(service.Count("/webrelay/directdownload/") - downloads > 1);
            }
        }
    }
}
