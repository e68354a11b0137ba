/*
 * Serializes a listprofile request carrying a cusid and the user and device tickets, with friendid
 * and deviceid always written as empty elements. The XmlWriter writes into a Utf8StringWriter, so
 * the declaration names UTF-8. The string is read after the writer is disposed and flushed.
 */
using System;
using System.Xml;
using System.IO;
using System.Threading;

namespace SelriNex.API.Request
{
    class ListProfile
    {

        public string cusid = null;
        public string userticket = null;
        public string deviceticket = null;

        public ListProfile(string cusid,string userticket,string deviceticket)
        {
            this.cusid = cusid;
            this.userticket = userticket;
            this.deviceticket = deviceticket;
        }

        public override string ToString()
        {
            using (StringWriter sw = new Utf8StringWriter()) {
            using (XmlWriter writer = XmlWriter.Create(sw))
            {
                writer.WriteStartDocument();

                writer.WriteStartElement("listprofile");
                writer.WriteElementString("cusid", cusid);
                writer.WriteElementString("userticket", userticket);
                writer.WriteElementString("deviceticket", deviceticket);
                // These two elements are always present but always empty in this request; no field
                // supplies them.
                writer.WriteElementString("friendid", "");
                writer.WriteElementString("deviceid", "");
                writer.WriteEndElement();
                writer.WriteEndDocument();


                
            } return sw.ToString();
            }

        }

        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');

    }
}
