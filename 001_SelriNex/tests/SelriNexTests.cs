/*
 * Unit tests of request bodies, ClientProfile's derived values, registry-backed settings and input
 * checks. Settings writes values under the library's current-user registry key and puts the
 * earlier values back on Dispose, which is why parallel runs are turned off for the assembly. The
 * request tests compare each request's sent form (ToString) with its log form (ToString2) and
 * decrypt the triple-DES provision field.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Win32;
using SelriNex;
using SelriNex.API.Request;
using SelriNex.Data;
using SelriNex.Utility;
using Xunit;

// The tests share the library's registry key.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SelriNexTests
{
    /// <summary>
    /// Sets values under the library's registry key and puts the old ones back.
    /// </summary>
    sealed class Settings : IDisposable
    {
        /// <summary>
        /// Opened under HKEY_CURRENT_USER, so the tests change only the current user's settings.
        /// </summary>
        const string Key = @"Software\BRIVERIA\BRIVERIA HomeCloud";
        /// <summary>
        /// The value each name had before its first Set, or null if it was absent, so Dispose
        /// deletes values that did not exist before.
        /// </summary>
        readonly Dictionary<string, object> saved = new Dictionary<string, object>();

        /// <summary>
        /// Takes name, value pairs, so the array length must be even; a null value removes the
        /// setting.
        /// </summary>
        public Settings(params string[] nameValues)
        {
            for (int i = 0; i < nameValues.Length; i += 2)
            {
                Set(nameValues[i], nameValues[i + 1]);
            }
        }

        public void Set(string name, string value)
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(Key))
            {
                // Only the first Set of a name records the old value, so later Sets of the same
                // name still restore the original.
                if (!saved.ContainsKey(name))
                {
                    saved[name] = key.GetValue(name);
                }
                if (value == null)
                {
                    // Passing false means a value that is already missing is not an error.
                    key.DeleteValue(name, false);
                }
                else
                {
                    key.SetValue(name, value);
                }
            }
        }

        /// <summary>
        /// Reads the stored value as it is, without the library's decoding; null if the key does
        /// not exist.
        /// </summary>
        public static object Raw(string name)
        {
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(Key))
            {
                return key == null ? null : key.GetValue(name);
            }
        }

        public void Dispose()
        {
            foreach (KeyValuePair<string, object> value in saved)
            {
                // Every name is already in saved, so Set only writes the registry and never
                // changes the dictionary while it is being enumerated.
                Set(value.Key, (string)value.Value);
            }
        }
    }

    public class RequestTests
    {
        [Fact]
        public void LoginBodyCarriesTheAccountAndDevice()
        {
            // The device service, type and permission elements are fixed; only the four arguments
            // vary.
            Assert.Equal("<?xml version=\"1.0\" encoding=\"utf-8\"?><login><userid>u1</userid><passwd>pw1</passwd>" +
                         "<devicemd5mac>d41d</devicemd5mac><devicename>box1</devicename><deviceservice>0001</deviceservice>" +
                         "<devicetype>01</devicetype><permission>1</permission></login>",
                         new Login("u1", "pw1", "d41d", "box1").ToString());
        }

        [Fact]
        public void InitattachableareaProvisionIsTheDes3OfTheDeviceDetails()
        {
            ClientProfile cp = new ClientProfile();
            // The second argument is sent as passwd and the third as devicemanagerhost.
            string body = new InitattAchableArea("u1", "hash", "127.0.0.1:1", "guid", "box1", cp).ToString();
            // The provision element holds Base64 triple-DES ciphertext of the device details.
            string provision = Regex.Match(body, "<provision>(.*)</provision>").Groups[1].Value;

            using (TripleDES des = TripleDES.Create())
            {
                // The placeholder key of ClientProfile.des3.
                des.Key = Encoding.UTF8.GetBytes("DES3_KEY_PLACE_24_BYTES_");
                // ECB with the default PKCS7 padding, the mode the provision must be decrypted
                // with.
                des.Mode = CipherMode.ECB;
                byte[] data = Convert.FromBase64String(provision);
                // The plaintext is fixed client type, version and machine id joined with the
                // profile's manufacturer, product name, uuid and mac.
                Assert.Equal("<clienttype>0</clienttype><clientversion>1.0.0.0</clientversion><manufacturer>" + cp.vmanufacturer +
                             "</manufacturer><productname>" + cp.vproductname + "</productname><machineid>DeviceHardwareVersion</machineid><uuid>" +
                             cp.vuuid + "</uuid><mac>" + cp.vmac + "</mac>",
                             Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(data, 0, data.Length)));
            }
            Assert.Contains("<userid>u1</userid><passwd>hash</passwd><areaguid>guid</areaguid><attachableareaname>box1</attachableareaname>" +
                            "<devicemanagerhost>127.0.0.1:1</devicemanagerhost>", body);
        }

        /// <summary>
        /// The log form is the body with the secret element emptied (the time stamps aside).
        /// </summary>
        [Theory]
        [InlineData("listattachablearea", "passwd")]
        [InlineData("login", "passwd")]
        [InlineData("getservicearea", "passwd")]
        [InlineData("initattachablearea", "passwd")]
        [InlineData("invitetoattachablearea", "passwd")]
        [InlineData("attachableareaheartbeat", "passwd")]
        [InlineData("requesttoken", "password")]
        [InlineData("newregister", "hashpwd")]
        [InlineData("obtaintoken", "accesscode")]
        [InlineData("listmerchandise", "token")]
        public void LogFormBlanksTheSecret(string request, string element)
        {
            // A marker that can be found in the sent form and must be absent from the log form.
            const string secret = "S3CRET";
            ClientProfile cp = new ClientProfile();
            string[] forms;
            switch (request)
            {
                // Each request type is built with the secret in the slot that ends up in the
                // element named by the test data.
                case "listattachablearea": { var r = new ListattAchableArea("u1", secret); forms = new[] { r.ToString(), r.ToString2() }; break; }
                case "login": { var r = new Login("u1", secret, "dev", "box1"); forms = new[] { r.ToString(), r.ToString2() }; break; }
                case "getservicearea": { var r = new GetServiceArea("u1", secret); forms = new[] { r.ToString(), r.ToString2() }; break; }
                case "initattachablearea": { var r = new InitattAchableArea("u1", secret, "h", "g", "box1", cp); forms = new[] { r.ToString(), r.ToString2() }; break; }
                case "invitetoattachablearea": { var r = new InviteToAttachableArea("u1", secret, "a1", "u2"); forms = new[] { r.ToString(), r.ToString2() }; break; }
                case "attachableareaheartbeat": { var r = new AttachableAreaheartBeat("u1", secret, "g"); forms = new[] { r.ToString(), r.ToString2() }; break; }
                case "requesttoken": { var r = new AcquireTokenRequest("u1", secret, "PROGKEY-0123456789-ABCDEF-XYZ", "tok"); forms = new[] { r.ToString(), r.ToString2() }; break; }
                case "newregister": { var r = new NewRegister("u1", secret, "u1@mail.example", "1", cp, "0"); forms = new[] { r.ToString(), r.ToString2() }; break; }
                case "obtaintoken": { var r = new ObtainToken("u1", secret); forms = new[] { r.ToString(), r.ToString2() }; break; }
                // The default branch covers "listmerchandise".
                default: { var r = new ListMerchanDise("u1", secret); forms = new[] { r.ToString(), r.ToString2() }; break; }
            }
            // Time stamps are removed because each ToString call may stamp its own time, which
            // would make the two forms differ.
            string sent = Regex.Replace(forms[0], "<time>-?[0-9]+</time>", "<time />");
            string logged = Regex.Replace(forms[1], "<time>-?[0-9]+</time>", "<time />");

            Assert.Contains("<" + element + ">" + secret + "</" + element + ">", sent);
            // The log form must equal the sent form with only the secret element emptied, e.g.
            // "<passwd>S3CRET</passwd>" becomes "<passwd />".
            Assert.Equal(sent.Replace("<" + element + ">" + secret + "</" + element + ">", "<" + element + " />"), logged);
        }

        [Fact]
        public void RequestTokenSendsTheFirst24CharactersOfTheProgramKey()
        {
            // Traced: "PROGKEY-" is 8 characters, the digits bring it to 18, the dash to 19 and
            // "ABCDE" to 24, so "F-XYZ" is dropped.
            Assert.Contains("<progkey>PROGKEY-0123456789-ABCDE</progkey>", new AcquireTokenRequest("u1", "p", "PROGKEY-0123456789-ABCDEF-XYZ", "").ToString());
            // A key under 24 characters makes ToString throw ArgumentOutOfRangeException rather
            // than send a short key.
            Assert.Throws<ArgumentOutOfRangeException>(() => new AcquireTokenRequest("u1", "p", "short", "").ToString());
        }

        /// <summary>
        /// Client reports carry both device ids in m (with the tool's prefix); a server report (type
        /// 2000) carries only the extra message and the server version.
        /// </summary>
        [Theory]
        [InlineData("2001", false, "CV", "[HOST][{0}][200][OK][7]")]
        [InlineData("2001", true, "CV", "test client [HOST][{0}][200][OK][7]")]
        [InlineData("2000", false, "SV", "[200][OK][7]")]
        public void OmniutilsReport(string type, bool tool, string version, string m)
        {
            // cnsdid is the normal device id and xnsdid the tool's; isToolsid picks which goes
            // into m.
            using (new Settings("cnsdid", "SETID", "xnsdid", "TOOLID"))
            {
                ClientProfile cp = new ClientProfile { asusid = "u1", publicip = "1.2.3.4", ClientVersion = "CV", ServerVersion = "SV", NewGetdeviceidHost = "HOST", isToolsid = tool };
                // The OS version is major and minor separated by a space.
                string osv = Environment.OSVersion.Version.Major + " " + Environment.OSVersion.Version.Minor;

                // The field order is fixed; v is the client version for type 2001 and the server
                // version for 2000, and m gets "test client " in front when isToolsid is set.
                Assert.Equal("{\"p\":\"" + cp.vproductname + "\",\"v\":\"" + version + "\",\"c\":\"" + type + "\",\"a\":\"makecall\",\"u\":\"u1\",\"h\":\"1.2.3.4\",\"r\":\"\"," +
                             "\"e\":\"60104\",\"osv\":\"" + osv + "\",\"t\":\"2020-01-01 00:00:00\",\"et\":\"123\",\"n\":\"5\",\"tu\":\"3\",\"m\":\"" + string.Format(m, tool ? "TOOLID" : "SETID") + "\"}",
                             new Omniutils(cp, "makecall", "60104", "2020-01-01 00:00:00", type, "123", "5", "3", "[200][OK][7]").ToString());
            }
        }
    }

    public class ClientProfileTests
    {
        [Fact]
        public void PasswordHashIsLowerCaseMd5()
        {
            ClientProfile cp = new ClientProfile { password = "password" };
            Assert.Equal("5f4dcc3b5aa765d61d8327deb882cf99", cp.MD5Pwd);
            // MD5Pwd is lower-case hex while hashstring returns the same digest in upper case.
            Assert.Equal("5F9706BFAF87B74CDA08AE7B830DC6D0", cp.hashstring("password"));
            // With no password set the hash is empty rather than the digest of an empty string.
            Assert.Equal("", new ClientProfile().MD5Pwd);
        }

        [Fact]
        public void ServiceAddressesComeFromTheSettings()
        {
            // Two setting names differ from their fields: "localgetway" feeds localgetway and
            // "Area" feeds servicegw.
            using (new Settings("serviceportal", "https://127.0.0.1:1", "serviceportalnotssl", "http://127.0.0.1:2", "aaespweb", "https://127.0.0.1:3",
                                "omniutilsurl", "http://127.0.0.1:4", "localgetway", "https://127.0.0.1:5", "Area", "https://127.0.0.1:6"))
            {
                ClientProfile cp = new ClientProfile();
                Assert.Equal(new[] { "https://127.0.0.1:1", "http://127.0.0.1:2", "https://127.0.0.1:3", "http://127.0.0.1:4", "https://127.0.0.1:5", "https://127.0.0.1:6" },
                             new[] { cp.serviceportal, cp.serviceportalnotssl, cp.aaespweb, cp.omniutilsurl, cp.localgetway, cp.servicegw });
            }
            // Removed settings give empty strings, not null.
            using (new Settings("serviceportal", null, "omniutilsurl", null))
            {
                Assert.Equal("", new ClientProfile().serviceportal);
                Assert.Equal("", new ClientProfile().omniutilsurl);
            }
        }

        [Fact]
        public void DeviceIdIsTheKeptOneOrANewOneForTheProfile()
        {
            // No stored client id, so the profile must make one.
            using (new Settings("cnsdid", null, "xnsdid", "TOOLID"))
            {
                ClientProfile cp = new ClientProfile();
                string fresh = cp.NewSetdeviceid;
                // A new id is 32 lower-case hex characters.
                Assert.Matches("^[0-9a-f]{32}$", fresh);
                // It is kept for the instance, but each new profile makes its own.
                Assert.Equal(fresh, cp.NewSetdeviceid);
                Assert.NotEqual(fresh, new ClientProfile().NewSetdeviceid);
                // With isToolsid the stored tool id is used instead.
                Assert.Equal("TOOLID", new ClientProfile { isToolsid = true }.NewSetdeviceid);

                RegistryKeys.SetRegistryKey("cnsdid", "KEPT");
                // A stored id wins even for a profile that had already made its own, so the
                // setting is read again on each access.
                Assert.Equal("KEPT", cp.NewSetdeviceid);
            }
        }

        [Fact]
        public void TunnelSettingsFollowTheLoginResults()
        {
            ClientProfile cp = new ClientProfile { NewGetdeviceid = "HOST", NewGetdeviceidHost = "HOST", NewGetdeviceidClient = "CLIENT" };
            cp.AAE_relayinfo.Add("127.0.0.1:1");
            cp.AAE_stuninfo.Add("127.0.0.1:2");
            cp.AAE_turninfo.Add("127.0.0.1:3");

            // Default ports forward local 50101 to remote 50443, which gives an https gateway in
            // TunnelPortsGiveTheGateway.
            Assert.Equal("50101,50443;", cp.asusnatnlPorts);
            // The server config uses NewGetdeviceid and adds srv-port; the client config uses the
            // client id and names the host as dest-device-id.
            Assert.Equal(new[] { "device-id;HOST", "sip-srv;127.0.0.1:1", "stun-srv;127.0.0.1:2", "turn-srv;127.0.0.1:3", "srv-port;50443" }, cp.asusnatnlServerConfig);
            Assert.Equal(new[] { "device-id;CLIENT", "sip-srv;127.0.0.1:1", "stun-srv;127.0.0.1:2", "turn-srv;127.0.0.1:3", "dest-device-id;HOST" }, cp.asusnatnlConfig);
        }
    }

    public class RegistryKeysTests
    {
        [Theory]
        [InlineData("secret password")]
        [InlineData("")]
        public void UpdIsStoredEncryptedAndReadBack(string value)
        {
            // The value is removed first and put back afterwards.
            using (new Settings("UPD", null))
            {
                RegistryKeys.SetRegistryKey("UPD", value);
                string raw = (string)Settings.Raw("UPD");
                // An empty value is only checked for the round trip, as its stored form is not
                // compared.
                if (value != "")
                {
                    // The stored form differs from the plain value and contains no '+'.
                    Assert.NotEqual(value, raw);
                    Assert.DoesNotContain("+", raw);
                }
                Assert.Equal(value, RegistryKeys.GetRegistryKey("UPD"));
            }
        }
    }

    public class ValidationTests
    {
        /// <summary>
        /// An empty account or password sends nothing to the addresses in the settings and leaves
        /// only the code's message.
        /// </summary>
        [Theory]
        [InlineData("client", "", "pw")]
        [InlineData("client", "u1", "")]
        [InlineData("server", null, "pw")]
        [InlineData("server", "u1", null)]
        public void EmptyAccountOrPasswordSendsNoRequest(string side, string id, string password)
        {
            // Port 0 lets the system choose a free port; connections are never accepted, so
            // Pending shows whether anything tried to connect.
            TcpListener service = new TcpListener(IPAddress.Loopback, 0);
            service.Start();
            string address = "https://127.0.0.1:" + ((IPEndPoint)service.LocalEndpoint).Port;
            try
            {
                using (new Settings("serviceportal", address, "aaespweb", address))
                {
                    // The client side gets empty strings and the server side nulls; both must be
                    // rejected the same way.
                    string message = side == "client"
                        ? new HomeCloudAPI(id, password, "", "").responseMessage
                        : new HomeCloudServerAPI(id, password, "box1").responseMessage;

                    // The message is exact, including the trailing line break.
                    Assert.Equal("asusid or password IsNullOrEmpty" + Environment.NewLine, message);
                    Assert.False(service.Pending());
                }
            }
            finally
            {
                service.Stop();
            }
        }
    }
}
