/*
 * Builds the resetattachablearea XML request with userid, password and attachableareaid, each
 * taken from the constructor arguments in that order.
 */
using System;
using System.Xml;
using System.IO;
using System.Threading;
using System.Resources;

namespace SelriNex.API.Request
{
    class ResetattAchableArea
    {
        public string asusid = null;
        public string md5Pwd;
        public string attachableareaid;
        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');
        public ResetattAchableArea( string asusid,String MD5Pwd, string attachableareaid)
        {
            this.asusid = asusid;
            this.md5Pwd = MD5Pwd;
            this.attachableareaid = attachableareaid;
        }

        public override string ToString()
        {

            using (TextWriter writer = new Utf8StringWriter())
            {
                // Disposing the XmlWriter flushes the end tags before writer.ToString() reads the
                // text.
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    xml.WriteStartDocument();
                    xml.WriteStartElement("resetattachablearea");
                    xml.WriteElementString("userid", this.asusid);
                    // The element name here is password, while the heartbeat and invite requests
                    // use passwd; each request keeps its own spelling.
                    xml.WriteElementString("password", this.md5Pwd);
                    xml.WriteElementString("attachableareaid", this.attachableareaid);
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                // There is no ToString2 variant here, so every rendering includes the password.
                return writer.ToString();
            }
        }






    }
}
