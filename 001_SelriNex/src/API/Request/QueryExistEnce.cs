/*
 * Builds the queryexistence XML request, whose only content is the userid element taken from the
 * constructor.
 */
using System;
using System.Xml;
using System.IO;
using System.Threading;

namespace SelriNex.API.Request
{
    class QueryExistEnce
    {
        public string asusid = null;
        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');
        public QueryExistEnce(string asusid)
        {
            this.asusid = asusid;
        }

        public override string ToString()
        {
            // New writers are created per call, so the instance can be rendered repeatedly with
            // identical output.
            using (TextWriter writer = new Utf8StringWriter())
            {
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    xml.WriteStartDocument();
                    xml.WriteStartElement("queryexistence");
                    // A null asusid still yields the element, written empty, so the request is
                    // always well-formed.
                    xml.WriteElementString("userid", this.asusid);
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                return writer.ToString();
            }
        }
    }
}
