/*
 * Renders an attachable-area heartbeat as an XML document with root attachableareaheartbeat
 * holding userid, passwd and areaguid, all taken straight from the constructor arguments. ToString
 * includes the stored password; ToString2 emits the identical structure with passwd left empty.
 */
using System;
using System.Xml;
using System.IO;
using System.Threading;
using System.Resources;

namespace SelriNex.API.Request
{
    class AttachableAreaheartBeat
    {
        public string asusid = null;
        public string md5Pwd;
        public string areaguid;
        /// <summary>
        /// Computed once, when the type is first used, from the culture of whichever thread
        /// triggers it; en-US becomes en_US.
        /// </summary>
        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');
        public AttachableAreaheartBeat( string asusid,String MD5Pwd, string areaguid)
        {
            this.asusid = asusid;
            this.md5Pwd = MD5Pwd;
            this.areaguid = areaguid;
        }

        public override string ToString()
        {

            // XmlWriter.Create takes the encoding named in the XML declaration from the TextWriter
            // passed in, so the writer type decides what the header says.
            using (TextWriter writer = new Utf8StringWriter())
            {
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    xml.WriteStartDocument();
                    xml.WriteStartElement("attachableareaheartbeat");
                    xml.WriteElementString("userid", this.asusid);
                    // No hashing happens here; the value is written exactly as passed to the
                    // constructor.
                    xml.WriteElementString("passwd", this.md5Pwd);
                    xml.WriteElementString("areaguid", this.areaguid);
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
                    xml.WriteStartElement("attachableareaheartbeat");
                    xml.WriteElementString("userid", this.asusid);
                    xml.WriteElementString("passwd", "");
                    xml.WriteElementString("areaguid", this.areaguid);
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                return writer.ToString();
            }
        }






    }
}
