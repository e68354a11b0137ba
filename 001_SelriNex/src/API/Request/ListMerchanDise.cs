/*
 * Builds the listmerchandise XML request from a user id and a token. ToString includes the token;
 * ToString2 replaces it with an empty element and keeps the shape identical.
 */
using System;
using System.Xml;
using System.IO;
using System.Threading;
using System.Resources;

namespace SelriNex.API.Request
{
    class ListMerchanDise
    {
        public string asusid = null;
        public string token = null;
        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');
        public ListMerchanDise(string asusid, string token)
        {
            this.asusid = asusid;
            this.token = token;
        }

        public override string ToString()
        {

            using (TextWriter writer = new Utf8StringWriter())
            {
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    // WriteStartDocument adds the XML declaration before the root, so the result
                    // begins with an <?xml ...?> header.
                    xml.WriteStartDocument();
                    xml.WriteStartElement("listmerchandise");
                    xml.WriteElementString("userid", this.asusid);
                    xml.WriteElementString("token", this.token);
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                // The XmlWriter has been disposed by this point, so every end tag has been flushed
                // into writer.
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
                    xml.WriteStartElement("listmerchandise");
                    xml.WriteElementString("userid", this.asusid);
                    // Only the token is blanked; userid stays, so ToString2 output still
                    // identifies the user.
                    xml.WriteElementString("token", "");
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                return writer.ToString();
            }
        }






    }
}
