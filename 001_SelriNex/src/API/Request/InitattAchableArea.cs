/*
 * Serializes an initattachablearea request. The user id, password hash, area identifier, name and
 * device manager host are written as plain elements, followed by a provision element whose text is
 * the output of cp.des3 applied to a string of client details. Client type and version come from a
 * fresh Provision; manufacturer, product, machine id, uuid and MAC come from the ClientProfile.
 * ToString and ToString2 build the same body except that ToString2 leaves passwd empty. Inputs
 * live in public fields, and nothing is cached between calls.
 */
using System;
using System.Xml;
using System.IO;
using System.Threading;
using SelriNex.Data;

namespace SelriNex.API.Request
{
    class InitattAchableArea
    {
        public ClientProfile cp;
        /// <summary>
        /// Each read constructs a new Provision, so the client type and client version lines below
        /// each use a separate instance.
        /// </summary>
        public Provision Prov
        {
            get
            {
                return new Provision();
            }
        }

        public string asusid = null;
        public string md5Pwd = null;
        public string devicemanagerhost = null;
        public string MD5MAC = null;
        public string HomeServerName = null;

        /// <summary>
        /// MD5MAC becomes the areaguid element and HomeServerName becomes attachableareaname. cp
        /// must be set before either serializer runs, since both read its fields and call cp.des3.
        /// </summary>
        public InitattAchableArea(string asusid, string MD5Pwd, string devicemanagerhost,string MD5MAC,string HomeServerName, ClientProfile cp)
        {
            this.asusid = asusid;
            this.md5Pwd = MD5Pwd;
            this.devicemanagerhost = devicemanagerhost;
            this.MD5MAC = MD5MAC;
            this.HomeServerName = HomeServerName;
            this.cp = cp;
        }

        public override string ToString()
        {
            using (StringWriter sw = new Utf8StringWriter()) {
            // The inner using must end before sw.ToString is called, because disposing the writer
            // is what flushes the closing tags into sw.
            using (XmlWriter writer = XmlWriter.Create(sw))
            {
                writer.WriteStartDocument();
                writer.WriteStartElement("initattachablearea");
                writer.WriteElementString("userid", asusid);
                writer.WriteElementString("passwd", md5Pwd);
                writer.WriteElementString("areaguid",MD5MAC);
                writer.WriteElementString("attachableareaname", HomeServerName);
                writer.WriteElementString("devicemanagerhost", devicemanagerhost);

                // provision is opened here and closed by the first WriteEndElement after the
                // encoded string, before the outer initattachablearea element is closed.
                writer.WriteStartElement("provision");
                #region EncryString
                // The tags are concatenated as raw text and reach the output only in the form
                // cp.des3 returns; the writer then escapes that result as character data inside
                // provision.
                string encryString = "";
                encryString += "<clienttype>" + Prov.Clienttype + "</clienttype>";
                encryString += "<clientversion>" + Prov.Version + "</clientversion>";
                encryString += "<manufacturer>" + cp.vmanufacturer + "</manufacturer>";
                encryString += "<productname>" + cp.vproductname + "</productname>";
                encryString += "<machineid>" + cp.vmachineid + "</machineid>";
                encryString += "<uuid>" + cp.vuuid + "</uuid>";
                encryString += "<mac>" + cp.vmac + "</mac>";
                #endregion
                string str = cp.des3(encryString);
                writer.WriteString(str);
                writer.WriteEndElement();
                writer.WriteEndElement();
                writer.WriteEndDocument();
            }return sw.ToString();
            }

        }

        /// <summary>
        /// Same as ToString with passwd written empty; the provision payload is still computed from
        /// cp and included unchanged.
        /// </summary>
        public string ToString2()
        {
            using (StringWriter sw = new Utf8StringWriter())
            {
                using (XmlWriter writer = XmlWriter.Create(sw))
                {
                    writer.WriteStartDocument();
                    writer.WriteStartElement("initattachablearea");
                    writer.WriteElementString("userid", asusid);
                    writer.WriteElementString("passwd", "");
                    writer.WriteElementString("areaguid", MD5MAC);
                    writer.WriteElementString("attachableareaname", HomeServerName);
                    writer.WriteElementString("devicemanagerhost", devicemanagerhost);

                    writer.WriteStartElement("provision");
                    #region EncryString
                    string encryString = "";
                    encryString += "<clienttype>" + Prov.Clienttype + "</clienttype>";
                    encryString += "<clientversion>" + Prov.Version + "</clientversion>";
                    encryString += "<manufacturer>" + cp.vmanufacturer + "</manufacturer>";
                    encryString += "<productname>" + cp.vproductname + "</productname>";
                    encryString += "<machineid>" + cp.vmachineid + "</machineid>";
                    encryString += "<uuid>" + cp.vuuid + "</uuid>";
                    encryString += "<mac>" + cp.vmac + "</mac>";
                    #endregion
                    string str = cp.des3(encryString);
                    writer.WriteString(str);
                    writer.WriteEndElement();
                    writer.WriteEndElement();
                    writer.WriteEndDocument();
                } return sw.ToString();
            }

        }

        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');

    }
}
