/*
 * Makes XmlWriter.Create over a StringWriter declare encoding="utf-8" instead of utf-16, since the
 * writer takes the declared encoding from this Encoding property.
 */
using System.Text;
using System.IO;

namespace SelriNex.API.Request
{
     // https://stackoverflow.com/questions/3050671/create-xmldocument-using-stringwriter-with-utf-8-encoding-replaces-characters-to
    class Utf8StringWriter : StringWriter
    {
        public override Encoding Encoding
        {
            get { return Encoding.UTF8; }
        }
    }
}
