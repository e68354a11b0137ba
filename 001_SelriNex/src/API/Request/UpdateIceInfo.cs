/*
 * Builds the updateiceinfo XML request carrying cusid, deviceid, deviceticket and an iceinfo
 * payload, all as plain element text.
 */
using System;
using System.Xml;
using System.IO;
using System.Threading;

namespace SelriNex.API.Request
{
    class UpdateIceInfo
    {
        public string cusid = null;
        public string deviceid = null;
        public string deviceticket = null;
        public string iceinfo = null;
        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');
        public UpdateIceInfo(string cusid, string deviceid, string deviceticket, string iceinfo)
        {
            this.cusid = cusid;
            this.deviceid = deviceid;
            this.deviceticket = deviceticket;
            this.iceinfo = iceinfo;
        }

        public override string ToString()
        {
            using (TextWriter writer = new Utf8StringWriter())
            {
                // XmlWriter.Create uses default settings here, so the output is not indented and
                // carries the XML declaration.
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    xml.WriteStartDocument();
                    xml.WriteStartElement("updateiceinfo");
                    // A null field produces an empty element rather than an exception.
                    xml.WriteElementString("cusid", this.cusid);
                    xml.WriteElementString("deviceid", this.deviceid);
                    xml.WriteElementString("deviceticket", this.deviceticket);
                    // iceinfo goes in as text, so any markup it contains is escaped (for example <
                    // becomes &lt;) rather than nested as elements.
                    xml.WriteElementString("iceinfo", this.iceinfo);
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                return writer.ToString();
            }
        }
    }
}
