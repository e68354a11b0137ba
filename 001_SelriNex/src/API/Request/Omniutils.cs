/*
 * Collects one activity record from a ClientProfile plus call-specific values and serializes it as
 * a flat JSON object with short keys. The three constructors make the same field assignments and
 * differ only in how n, tu and the message m are set: the eight-argument form takes n and tu, the
 * nine-argument form also appends an extra message, and the six-argument form sets n and tu to
 * empty strings. ToString reads only the fields set at construction, and nothing recomputes them
 * later.
 */
using System;
using System.IO;
using System.Threading;
using System.Resources;
using SelriNex.Data;

namespace SelriNex.API.Request
{
    class Omniutils
    {
        /// <summary>
        /// Local time at construction in yyyy-MM-dd HH:mm:ss form, on a 24-hour clock.
        /// </summary>
        public string Send_Time = null;
        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');
        public string productionname = "";
        public string applicationversion = "";
        public string applicationtype = "";
        public string attemptaction = "";
        public string deviceID = "";
        public string serviceIP = "";
        public string activitystatus = "";
        public string osversion = "";
        public string activitytime = "";
        public string lastCommandTime = "";
        /// <summary>
        /// Every constructor overwrites these "0" defaults, so the defaults never reach the output.
        /// </summary>
        public string n = "0";
        public string tu = "0";
        public string m = "";
        public Omniutils(ClientProfile clientProfile, string attemptaction, string activitystatus, string activitytime, string applicationtype, string lastCommandTime,string n,string tu )
        {
            productionname = clientProfile.vproductname;
            Send_Time = System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");

            this.attemptaction = attemptaction;
            deviceID = clientProfile.asusid;
            serviceIP = clientProfile.publicip;
            this.activitystatus = activitystatus;
            // Joins the major and minor OS version with a space; a version 10.0 host gives "10 0".
            osversion = Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor); ;
            this.activitytime = activitytime;
            this.applicationtype = applicationtype;
            this.lastCommandTime = lastCommandTime;
            this.n = n;
            this.tu = tu;

            
            // Server profiles, and any call with applicationtype "2000", report ServerVersion and
            // carry no device tag in m; all others report ClientVersion and a tag built from the
            // two device id strings.
            if (clientProfile.isserver||applicationtype=="2000")
            {
                this.m = "";
                applicationversion = clientProfile.ServerVersion;
            }
            else
            {
                // isToolsid adds the prefix "test client ": with host H and id D, m becomes "test
                // client [H][D]" rather than "[H][D]".
                if (clientProfile.isToolsid)
                    this.m = "test client [" + clientProfile.NewGetdeviceidHost + "][" + clientProfile.NewSetdeviceid + "]";
                else
                    this.m = "[" + clientProfile.NewGetdeviceidHost + "][" + clientProfile.NewSetdeviceid + "]";
                applicationversion = clientProfile.ClientVersion;
            }
        }
        public Omniutils(ClientProfile clientProfile, string attemptaction, string activitystatus, string activitytime, string applicationtype, string lastCommandTime, string n, string tu, string addmsg)
        {
            // Stays empty when addmsg is null or empty, so m then holds no extra text.
            string NewmsgNote = "";
            if(!string.IsNullOrEmpty(addmsg)) //判斷請求時傳入之msg不為空白
            {
                NewmsgNote = addmsg;
            }

            productionname = clientProfile.vproductname;
            Send_Time = System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");

            this.attemptaction = attemptaction;
            deviceID = clientProfile.asusid;
            serviceIP = clientProfile.publicip;
            this.activitystatus = activitystatus;
            osversion = Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor); ;
            this.activitytime = activitytime;
            this.applicationtype = applicationtype;
            this.lastCommandTime = lastCommandTime;
            this.n = n;
            this.tu = tu;

            if (clientProfile.isserver || applicationtype == "2000")
            {
                // On the server path m is just the extra message; addmsg "disk full" gives m =
                // "disk full".
                this.m = NewmsgNote;
                applicationversion = clientProfile.ServerVersion;
            }
            else
            {
                if(clientProfile.isToolsid)
                    this.m = "test client [" + clientProfile.NewGetdeviceidHost + "][" + clientProfile.NewSetdeviceid + "]" + NewmsgNote;
                else
                    this.m = "[" + clientProfile.NewGetdeviceidHost + "][" + clientProfile.NewSetdeviceid + "]" + NewmsgNote;
                applicationversion = clientProfile.ClientVersion;
            }
        }

        public Omniutils(ClientProfile clientProfile, string attemptaction, string activitystatus, string activitytime, string applicationtype, string lastCommandTime)
        {
            productionname = clientProfile.vproductname;
            Send_Time = System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");

            this.attemptaction = attemptaction;
            deviceID = clientProfile.asusid;
            serviceIP = clientProfile.publicip;
            this.activitystatus = activitystatus;
            osversion = Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor); ;
            this.activitytime = activitytime;
            this.applicationtype = applicationtype;
            this.lastCommandTime = lastCommandTime;
            // This overload sends empty n and tu values rather than the "0" field defaults.
            this.n = "";
            this.tu = "";

            if (clientProfile.isserver || applicationtype == "2000")
            {
                this.m = "";
                applicationversion = clientProfile.ServerVersion;
            }
            else
            {
                applicationversion = clientProfile.ClientVersion;

                if(clientProfile.isToolsid)
                    this.m = "test client [" + clientProfile.NewGetdeviceidHost + "][" + clientProfile.NewSetdeviceid + "]";
                else
                    this.m = "[" + clientProfile.NewGetdeviceidHost + "][" + clientProfile.NewSetdeviceid + "]";
            }
        }

        /// <summary>
        /// Plain string concatenation: only m is escaped, so a quote or backslash in any other field
        /// yields invalid JSON.
        /// </summary>
        public override string ToString()
        {
            // The TextWriter only wraps the finished string; ToString returns exactly the text
            // written.
            using (TextWriter writer = new Utf8StringWriter())
            {
                string jsontxt = "";
                string qjsontxt = "";


                qjsontxt += "\"p\":\"" + productionname + "\",";
                qjsontxt += "\"v\":\"" + applicationversion + "\",";
                qjsontxt += "\"c\":\"" + applicationtype + "\",";
                qjsontxt += "\"a\":\"" + attemptaction + "\",";
                qjsontxt += "\"u\":\"" + deviceID + "\",";
                qjsontxt += "\"h\":\"" + serviceIP + "\",";
                // The r key is always written with an empty value.
                qjsontxt += "\"r\":\"" + "" + "\",";
                qjsontxt += "\"e\":\"" + activitystatus + "\",";
                qjsontxt += "\"osv\":\"" + osversion + "\",";
                qjsontxt += "\"t\":\"" + activitytime + "\",";
                qjsontxt += "\"et\":\"" + lastCommandTime + "\",";
                qjsontxt += "\"n\":\"" + n + "\",";
                qjsontxt += "\"tu\":\"" + tu + "\",";

                // JavaScriptStringEncode escapes quotes, backslashes and control characters in m
                // without adding surrounding quotes, which the literal quotes here supply.
                qjsontxt += "\"m\":\"" + System.Web.HttpUtility.JavaScriptStringEncode(m) + "\"";



                // Key order in the output follows the order of the concatenations above, ending
                // with m and no trailing comma.
                jsontxt = "{" + qjsontxt + "}";

                writer.Write(jsontxt);
                return writer.ToString();
            }
        }
    }
}
