/*
 * Builds a keepalive XML document with root keepalive and the three stored identifiers cusid,
 * deviceid and deviceticket, written in that order.
 */
using System;
using System.Xml;
using System.IO;
using System.Threading;

namespace SelriNex.API.Request
{
    class KeepAlive
    {
        public string cusid = null;
        public string deviceid = null;
        public string deviceticket = null;
        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');
        public KeepAlive(string cusid , string deviceid, string deviceticket)
        {
            this.cusid = cusid;
            this.deviceid = deviceid;
            this.deviceticket = deviceticket;
        }

        public override string ToString()
        {
            // Each call creates its own writer pair, so repeated or concurrent calls on one
            // instance share no output buffer.
            using (TextWriter writer = new Utf8StringWriter())
            {
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    xml.WriteStartDocument();
                    xml.WriteStartElement("keepalive");
                    // A null field still produces its element, just an empty one, because
                    // WriteElementString omits only the text content.
                    xml.WriteElementString("cusid", this.cusid);
                    xml.WriteElementString("deviceid", this.deviceid);
                    xml.WriteElementString("deviceticket", this.deviceticket);
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                return writer.ToString();
            }
        }
    }
}
