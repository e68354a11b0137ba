/*
 * Builds the updateprofile XML request: three identifiers at the top level and a nested profile
 * block holding the device name, three fixed values, and the NAT and description strings. The
 * stored HomeServerName is what appears as devicename.
 */
using System;
using System.Xml;
using System.IO;
using System.Threading;
using System.Resources;

namespace SelriNex.API.Request
{
    class UpdateProfile
    {
        public string cusid = null;
        public string deviceid = null;
        public string deviceticket = null;
        public string HomeServerName = null;
        public string devicedesc = null;
        public string devicenat = null;
        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');
        public UpdateProfile(string cusid, string deviceid, string deviceticket, string HomeServerName, string devicedesc, string devicenat)
        {
            this.cusid = cusid;
            this.deviceid = deviceid;
            this.deviceticket = deviceticket;
            this.HomeServerName = HomeServerName;
            this.devicedesc = devicedesc;
            this.devicenat = devicenat;
        }

        public override string ToString()
        {

            using (TextWriter writer = new Utf8StringWriter())
            {
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    xml.WriteStartDocument();
                    xml.WriteStartElement("updateprofile");
                    xml.WriteElementString("cusid", this.cusid);
                    xml.WriteElementString("deviceid", this.deviceid);
                    xml.WriteElementString("deviceticket", this.deviceticket);
                    // profile is closed by the first of the two WriteEndElement calls below and
                    // updateprofile by the second; that order is what nests the block correctly.
                    xml.WriteStartElement("profile");
                    xml.WriteElementString("devicename", this.HomeServerName);
                    // deviceservice "0001", devicestatus "2" and permission "1" are constants,
                    // written the same on every call regardless of the instance.
                    xml.WriteElementString("deviceservice", "0001");
                    xml.WriteElementString("devicestatus", "2");
                    xml.WriteElementString("permission", "1");
                    // devicenat precedes devicedesc in the output even though the constructor
                    // takes them in the opposite order.
                    xml.WriteElementString("devicenat", this.devicenat);
                    xml.WriteElementString("devicedesc", this.devicedesc);
                    xml.WriteEndElement();
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                return writer.ToString();
            }
        }
    }
}
