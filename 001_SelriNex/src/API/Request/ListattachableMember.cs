/*
 * Builds the listattachablemember XML request with userid, accesscode and a time stamp. The stamp
 * is taken fresh on each ToString call and also kept in the public Time field, so reading Time
 * after the call gives the value that was sent.
 */
using System;
using System.Xml;
using System.IO;
using System.Threading;
using System.Resources;

namespace SelriNex.API.Request
{
    class ListattachableMember
    {
        public string Time;
        public string asusid = null;
        public string accesscode = null;
        
        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');
        public ListattachableMember(string asusid, string accesscode)
        {
            this.asusid = asusid;
            this.accesscode = accesscode;
        }

        public override string ToString()
        {

            // TickCount counts milliseconds since system start; for example 123456 becomes the
            // string "123456". It wraps to a negative value after about 24.9 days.
            Time = Environment.TickCount.ToString();
            using (TextWriter writer = new Utf8StringWriter())
            {
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    xml.WriteStartDocument();
                    xml.WriteStartElement("listattachablemember");
                    xml.WriteElementString("userid", this.asusid);
                    xml.WriteElementString("accesscode", this.accesscode);
                    xml.WriteElementString("time", this.Time);
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                return writer.ToString();
            }
        }






    }
}
