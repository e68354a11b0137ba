/*
 * Builds the XML body of a getservicearea request from a user id and a password hash. Both methods
 * write through an XmlWriter into a Utf8StringWriter, so the declaration names UTF-8. The two
 * methods differ only in whether the passwd element carries the hash.
 */
using System;
using System.Xml;
using System.IO;
using System.Threading;

namespace SelriNex.API.Request
{
    class GetServiceArea
    {

        /// <summary>
        /// The two public fields are read each time a serializer runs, so changing them after
        /// construction changes the next document produced.
        /// </summary>
        public string asusid = null;
        public string md5Pwd = null;

        public GetServiceArea(string asusid, string MD5Pwd)
        {
            this.asusid = asusid;
            this.md5Pwd = MD5Pwd;
        }

        public override string ToString()
        {
            // The string is read only after the inner using disposes the XmlWriter, which flushes
            // the end tags into sw; reading sw earlier could return an incomplete document.
            using (StringWriter sw = new Utf8StringWriter()) {
             using (XmlWriter writer = XmlWriter.Create(sw))
             {
                writer.WriteStartDocument();

                writer.WriteStartElement("getservicearea");
                writer.WriteElementString("userid", asusid);
                writer.WriteElementString("passwd", md5Pwd);
                writer.WriteEndElement();
                writer.WriteEndDocument();

                  
             } return sw.ToString();
            }
         
        }

        /// <summary>
        /// Writes the same document as ToString but with an empty passwd element, so the result
        /// never contains the hash.
        /// </summary>
        public string ToString2()
        {
            using (StringWriter sw = new Utf8StringWriter())
            {
                using (XmlWriter writer = XmlWriter.Create(sw))
                {
                    writer.WriteStartDocument();

                    writer.WriteStartElement("getservicearea");
                    writer.WriteElementString("userid", asusid);
                    writer.WriteElementString("passwd", "");
                    writer.WriteEndElement();
                    writer.WriteEndDocument();


                } return sw.ToString();
            }

        }

        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');

    }
}
