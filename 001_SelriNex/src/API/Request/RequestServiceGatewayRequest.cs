/*
 * Builds the requestservicegateway XML request: userid, password, the thread culture as language,
 * and a fixed service value of 1.
 */
using System;
using System.Xml;
using System.IO;
using System.Threading;
using System.Resources;

namespace SelriNex.API.Request
{
    public class RequestServiceGatewayRequest
    {
        public string asusid = null;
        public string hashedPwd = null;
        /// <summary>
        /// Captured once for the type; a thread culture of fr-FR is sent as fr_FR, and the
        /// invariant culture gives an empty string.
        /// </summary>
        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');

        public RequestServiceGatewayRequest(string asusid, string hashedPwd)
        {
            this.asusid = asusid;
            this.hashedPwd = hashedPwd;
          
        }

        public override string ToString()
        {

            using (TextWriter writer = new Utf8StringWriter())
            {
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    xml.WriteStartDocument();
                    xml.WriteStartElement("requestservicegateway");
                    xml.WriteElementString("userid", this.asusid);
                    // hashedPwd is written as given; nothing beyond XML escaping is applied here.
                    xml.WriteElementString("password", this.hashedPwd);
                    xml.WriteElementString("language", language);
                    xml.WriteElementString("service", "1");
                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                return writer.ToString();
            }
        }

    }
}
