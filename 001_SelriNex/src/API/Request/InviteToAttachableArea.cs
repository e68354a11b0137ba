/*
 * Builds the invitation request for an attachable area as XML, root invitetoattachablearea with
 * userid, passwd, attachableareaid and inviteeuserid. ToString carries the stored password, while
 * ToString2 writes the same elements with passwd empty, so its output never contains the password.
 * Both create a new XmlWriter per call and return the whole document as one string.
 */
using System;
using System.Xml;
using System.IO;
using System.Threading;
using System.Resources;

namespace SelriNex.API.Request
{
    class InviteToAttachableArea
    {
        public string asusid = null;
        public string md5Pwd;
        public string attachableareaid;
        public string inviteeuserid;
        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');
        /// <summary>
        /// The MD5Pwd argument lands in md5Pwd unchanged; nothing here computes a hash.
        /// </summary>
        public InviteToAttachableArea(string asusid,String MD5Pwd, string attachableareaid,string inviteeuserid)
        {
            this.asusid = asusid;
            this.md5Pwd = MD5Pwd;
            this.attachableareaid = attachableareaid;
            this.inviteeuserid = inviteeuserid;
        }

        public override string ToString()
        {

            using (TextWriter writer = new Utf8StringWriter())
            {
                // The XmlWriter is disposed before writer.ToString() is read, which flushes the
                // closing tags into the TextWriter; reading inside the inner using block could
                // return a truncated document.
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    xml.WriteStartDocument();
                    xml.WriteStartElement("invitetoattachablearea");
                    xml.WriteElementString("userid", this.asusid);
                    xml.WriteElementString("passwd", this.md5Pwd);
                    xml.WriteElementString("attachableareaid", this.attachableareaid);
                    xml.WriteElementString("inviteeuserid", this.inviteeuserid);
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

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
                    xml.WriteStartElement("invitetoattachablearea");
                    xml.WriteElementString("userid", this.asusid);
                    // An empty string makes WriteElementString emit a self-closing passwd element.
                    xml.WriteElementString("passwd", "");
                    xml.WriteElementString("attachableareaid", this.attachableareaid);
                    xml.WriteElementString("inviteeuserid", this.inviteeuserid);
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                return writer.ToString();
            }
        }



    }
}
