/*
 * Builds the obtaintoken XML request from a user id and an access code. ToString writes both
 * values; ToString2 writes the same document with accesscode empty, so the code itself does not
 * appear in that output.
 */
using System;
using System.Xml;
using System.IO;
using System.Threading;
using System.Resources;

namespace SelriNex.API.Request
{
    class ObtainToken
    {
        public string asusid = null;
        public string accesscode = null;
        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');
        public ObtainToken(string asusid, string accesscode)
        {
            this.asusid = asusid;
            this.accesscode = accesscode;
        }

        public override string ToString()
        {

            // A new writer pair per call means the method shares no state between calls; the
            // instance fields are only read.
            using (TextWriter writer = new Utf8StringWriter())
            {
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    xml.WriteStartDocument();
                    xml.WriteStartElement("obtaintoken");
                    xml.WriteElementString("userid", this.asusid);
                    xml.WriteElementString("accesscode", this.accesscode);
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                // The returned text holds the XML declaration followed by the single obtaintoken
                // root.
                return writer.ToString();
            }
        }

        public string ToString2()
        {

            using (TextWriter writer = new Utf8StringWriter())
            {
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    xml.WriteStartDocument();
                    xml.WriteStartElement("obtaintoken");
                    xml.WriteElementString("userid", this.asusid);
                    // The accesscode element is kept but emptied, so the document shape matches
                    // ToString's.
                    xml.WriteElementString("accesscode", "");
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                return writer.ToString();
            }
        }






    }
}
