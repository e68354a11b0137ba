/*
 * Serializes a login request. The user id, password hash, device MAC hash and device name come
 * from the constructor, followed by three fixed elements for service, device type and permission.
 * ToString includes the password hash, while ToString2 produces the identical document with passwd
 * empty. Both write through an XmlWriter over a Utf8StringWriter and return the text only after
 * the writer is disposed.
 */
using System;
using System.Xml;
using System.IO;
using System.Threading;

namespace SelriNex.API.Request
{
    class Login
    {

        public string asusid = null;
        public string md5Pwd = null;
        public string devicemd5mac = null;
        public string devicename = null;

        /// <summary>
        /// No hashing is done here: MD5Pwd and devicemd5mac are stored and later written exactly as
        /// given.
        /// </summary>
        public Login(string asusid, string MD5Pwd, string devicemd5mac, string devicename)
        {
            this.asusid = asusid;
            this.md5Pwd = MD5Pwd;
            this.devicemd5mac = devicemd5mac;
            this.devicename = devicename;
        }

        public override string ToString()
        {
            using (StringWriter sw = new Utf8StringWriter()) {
            using (XmlWriter writer = XmlWriter.Create(sw))
            {
                writer.WriteStartDocument();

                writer.WriteStartElement("login");
                writer.WriteElementString("userid", asusid);
                writer.WriteElementString("passwd", md5Pwd);
                writer.WriteElementString("devicemd5mac", devicemd5mac);
                writer.WriteElementString("devicename", devicename);
                // These three values are constants rather than fields, so every login request
                // declares the same service, type and permission.
                writer.WriteElementString("deviceservice", "0001");//0001: Offer AiCloud service.
                writer.WriteElementString("devicetype", "01");//01: Server type device, 02: Client type device"; 
                writer.WriteElementString("permission", "1");//default:1
                writer.WriteEndElement();
                writer.WriteEndDocument();

                
            }return sw.ToString();
            }

        }

        /// <summary>
        /// Only passwd differs from ToString. The fixed elements are repeated here and must be
        /// changed in both places to keep the two documents aligned.
        /// </summary>
        public string ToString2()
        {
            using (StringWriter sw = new Utf8StringWriter())
            {
                using (XmlWriter writer = XmlWriter.Create(sw))
                {
                    writer.WriteStartDocument();

                    writer.WriteStartElement("login");
                    writer.WriteElementString("userid", asusid);
                    writer.WriteElementString("passwd", "");
                    writer.WriteElementString("devicemd5mac", devicemd5mac);
                    writer.WriteElementString("devicename", devicename);
                    writer.WriteElementString("deviceservice", "0001");//0001: Offer AiCloud service.
                    writer.WriteElementString("devicetype", "01");//01: Server type device, 02: Client type device"; 
                    writer.WriteElementString("permission", "1");//default:1
                    writer.WriteEndElement();
                    writer.WriteEndDocument();


                } return sw.ToString();
            }

        }

        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');

    }
}
