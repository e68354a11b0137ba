/*
 * Builds the userbindtodevice_update XML request: the three identifiers followed by one
 * paireduser_userid element per entry in the list, in list order.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;
using System.Threading;

namespace SelriNex.API.Request
{
    class Userbindtodevice_update
    {
        public string cusid = null;
        public string deviceid = null;
        public string deviceticket = null;
        /// <summary>
        /// The constructor replaces this initial list with the argument, so the instance holds the
        /// caller's list itself, and later changes to it show up in the next ToString.
        /// </summary>
        public List<string> paireduser_userid = new List<string>();
        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');
        public Userbindtodevice_update(string cusid, string deviceid, string deviceticket, List<string> paireduser_userid)
        {
            this.cusid = cusid;
            this.deviceid = deviceid;
            this.deviceticket = deviceticket;
            this.paireduser_userid = paireduser_userid;
        }

        public override string ToString()
        {
            using (TextWriter writer = new Utf8StringWriter())
            {
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    xml.WriteStartDocument();
                    xml.WriteStartElement("userbindtodevice_update");
                    xml.WriteElementString("cusid", this.cusid);
                    xml.WriteElementString("deviceid", this.deviceid);
                    xml.WriteElementString("deviceticket", this.deviceticket);
                    // An empty list writes no paireduser_userid elements, and a null list throws
                    // when the loop starts. Duplicate ids are written as many times as they
                    // appear.
                    foreach (string userid in paireduser_userid)
                    {
                        xml.WriteElementString("paireduser_userid", userid);
                    }
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                return writer.ToString();
            }
        }
    }
}
