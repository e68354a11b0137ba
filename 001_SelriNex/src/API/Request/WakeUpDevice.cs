/*
 * Serializes a wakeupdevice request holding a cusid, a deviceid with its deviceticket, and a
 * todeviceid. The root element and its four children are written in a fixed order through an
 * XmlWriter over a Utf8StringWriter. The string is returned only after the writer is disposed and
 * has flushed.
 */
using System;
using System.Xml;
using System.IO;
using System.Threading;

namespace SelriNex.API.Request
{
    class WakeUpDevice
    {
        public string cusid = null;
        public string deviceid = null;
        public string deviceticket = null;
        public string todeviceid = null;

        /// <summary>
        /// Each argument is stored unchanged and later written as the element of the same name.
        /// </summary>
        public WakeUpDevice(string cusid, string deviceid, string deviceticket, string todeviceid)
        {
            this.cusid = cusid;
            this.deviceid = deviceid;
            this.deviceticket = deviceticket;
            this.todeviceid = todeviceid;
        }

        public override string ToString()
        {
            using (StringWriter sw = new Utf8StringWriter()) {
            using (XmlWriter writer = XmlWriter.Create(sw))
            {
                writer.WriteStartDocument();

                writer.WriteStartElement("wakeupdevice");
                writer.WriteElementString("cusid", cusid);
                writer.WriteElementString("deviceid", deviceid);
                writer.WriteElementString("deviceticket", deviceticket);
                writer.WriteElementString("todeviceid", todeviceid);
                writer.WriteEndElement();
                writer.WriteEndDocument();


               
            } return sw.ToString();
            }

        }

        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');

    }
}
