/*
 * Builds the XML document for removing a member from an attachable area: root
 * deleteattachableareamember with userid, password, attachableareaid and memberuserid, in that
 * order. Values are written exactly as passed to the constructor.
 */
using System;
using System.Xml;
using System.IO;
using System.Threading;
using System.Resources;

namespace SelriNex.API.Request
{
    class DeleteattachableareaMembe
    {
        public string asusid = null;
        public string password = null;
        public string attachableareaid = null;
        public string memberuserid = null;
        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');
        public DeleteattachableareaMembe( string asusid, string password, string attachableareaid, string memberuserid)
        {
            this.asusid = asusid;
            this.password = password;
            this.attachableareaid = attachableareaid;
            this.memberuserid = memberuserid;
        }

        public override string ToString()
        {

            using (TextWriter writer = new Utf8StringWriter())
            {
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    xml.WriteStartDocument();
                    xml.WriteStartElement("deleteattachableareamember");
                    xml.WriteElementString("userid", this.asusid);
                    // There is no variant here that blanks the password, so every call to ToString
                    // includes it.
                    xml.WriteElementString("password", this.password);
                    xml.WriteElementString("attachableareaid", this.attachableareaid);
                    // WriteElementString escapes characters such as < and & in the values, and a
                    // null value produces an empty element, so the document stays well-formed.
                    xml.WriteElementString("memberuserid", this.memberuserid);
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                return writer.ToString();
            }
        }






    }
}
