/*
 * Holds the values for a token request and renders them as an XML document whose root element is
 * aaa, with userid, password, progkey, a time stamp and an optional token. ToString writes the
 * stored password, while ToString2 writes the same document with an empty password element. Each
 * call builds a fresh document, so the time element differs between calls.
 */
using System;
using System.IO;
using System.Xml;

namespace SelriNex.API.Request
{
    public class AcquireTokenRequest
    {
        public string asusid = null;
        public string symPwd = null;
        public string pkey = null;
        public string token = null;

        public AcquireTokenRequest(string asusid, string symPwd, string pkey, string token)
        {
            this.asusid = asusid;
            this.symPwd = symPwd;
            this.pkey = pkey;
            this.token = token;
        }

        public string ToString2()
        {
            using (TextWriter writer = new Utf8StringWriter())
            {
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    xml.WriteStartDocument();
                    xml.WriteStartElement("aaa");
                    xml.WriteElementString("userid", this.asusid);
                    xml.WriteElementString("password", "");
                    // pkey must be non-null and at least 24 characters long, because Substring(0,
                    // 24) throws otherwise; only its first 24 characters are sent.
                    xml.WriteElementString("progkey", this.pkey.Substring(0, 24));
                    // Environment.TickCount is the milliseconds since system start as a signed
                    // int, so the value grows between calls and turns negative after about 24.9
                    // days of uptime.
                    xml.WriteElementString("time", Environment.TickCount.ToString());
                    // A null or empty token leaves the element out entirely rather than writing an
                    // empty one.
                    if (!String.IsNullOrEmpty(this.token))
                    {
                        xml.WriteElementString("token", this.token);
                    }

                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                return writer.ToString();
            }
        }
        public override string ToString()
        {
            using (TextWriter writer = new Utf8StringWriter())
            {
                using (XmlWriter xml = XmlWriter.Create(writer))
                {
                    xml.WriteStartDocument();
                    xml.WriteStartElement("aaa");
                    xml.WriteElementString("userid", this.asusid);
                    xml.WriteElementString("password", this.symPwd);
                    xml.WriteElementString("progkey", this.pkey.Substring(0, 24));
                    xml.WriteElementString("time", Environment.TickCount.ToString());
                    if (!String.IsNullOrEmpty(this.token))
                    {
                        xml.WriteElementString("token", this.token);
                    }

                    xml.WriteEndElement();
                    xml.WriteEndDocument();
                }

                return writer.ToString();
            }
        }



    }
}
