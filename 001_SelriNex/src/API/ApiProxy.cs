/*
 * Talks to several remote HTTP services and keeps the results on a shared Data.ClientProfile: an
 * AAE device server, a service portal, a service gateway, an update feed and a health-report
 * endpoint. Most public methods follow the same pattern. They build a Request object from profile
 * fields, send its ToString() through the private postData helper, and parse the reply with
 * XmlDocument. They then copy the reply's "status" text into clientProfile.errStateCode, copy
 * selected reply fields back onto the profile, and return a readable log string. Because the
 * profile is both input and output, call order matters: listattachablearea, getservicearea and the
 * login methods fill the hosts, ids and tickets that later calls send. While isloginfinish is
 * false, several calls also append "name,status,time,ms" rows to sendQ and add to logintotaltime.
 * postData writes the static srUrl that the certificate callback reads during the handshake.
 */
using System;
using System.Text;
using System.Windows.Forms;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.NetworkInformation;
using System.Xml;
using System.Collections.Generic;
using System.Diagnostics;
using System.Reflection;
using SelriNex.Utility;
using System.ServiceProcess;  
namespace SelriNex.API
{
	/// <summary>
	/// Keeps no per-instance state, so any instance behaves the same. All results flow out through
	/// the ClientProfile passed to each call and through the returned log text.
	/// </summary>
	public class ApiProxy
	{
        /// <summary>
        /// Static, so it is shared by every instance. postData sets it to the URL being posted just
        /// before the request is made, and ValidateServerCertificate reads it while checking that
        /// request's certificate. It therefore always reflects the most recent postData call.
        /// </summary>
        public static string srUrl = "";
	
		public ApiProxy()
		{} 
        #region  WAN DDNS Init
        /// <summary>
        /// Sends a KeepAlive built from cusid, deviceidMD5 and deviceticket to aaespweb +
        /// "/aae/keepalive". Those fields must already be set: cusid and deviceticket come from a
        /// login reply, and deviceidMD5 and aaespweb come from listattachablearea. Status codes
        /// "0", "1" and "7" get named log lines. Any other code is logged with its number and no
        /// trailing newline, and is still copied to errStateCode.
        /// </summary>
        public string keepalive(Data.ClientProfile clientProfile)
        {
            string msg = ""; 
            string str = "";
            try
            {

                 
                XmlDocument result_xml = new XmlDocument();
                Request.KeepAlive aae_keepalive = new Request.KeepAlive(

                                                            clientProfile.cusid,
                                                            clientProfile.deviceidMD5,
                                                            clientProfile.deviceticket


                                                                 );

                msg += "[ KeepAlive ]" + Environment.NewLine;
                // postData returns "" for an empty body and null when the request throws. Only ""
                // is stopped by the check below, and it returns without touching errStateCode,
                // which keeps the previous call's value. A null reaches LoadXml, which throws, and
                // the catch then sets errStateCode to "-1".
                str = postData(clientProfile.aaespweb + "/aae/keepalive", aae_keepalive.ToString(), clientProfile);
                if (str == "")
                {
                    msg += "responseXML is NULL,  Fail" + Environment.NewLine;
                    return msg;
                }

                // LoadXml throws XmlException if the reply is not well-formed XML, such as an HTML
                // error page. The catch block then records "-1" and the exception text.
                result_xml.LoadXml(str);

                if (result_xml != null)
                {
                    // SelectSingleNode("status") is evaluated relative to the root element, so the
                    // reply must have a direct child named status. If it is missing, InnerText is
                    // read on null, the resulting NullReferenceException is caught, and
                    // errStateCode becomes "-1".
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        msg += "Success" + Environment.NewLine;
                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "1")
                    {
                   
                        msg += "Authentication Fail" + Environment.NewLine;
                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "7")
                    {
                        msg += "Invalid xml document" + Environment.NewLine;
                    }
                    else
                    {
                        msg += "KeepAlive Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    // Stores the raw status text, not a number, so callers compare errStateCode
                    // against strings such as "0". This assignment runs for success and for every
                    // failure code alike.
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                }
                else
                {
                    msg += "KeepAlive Fail" + Environment.NewLine;
                    clientProfile.errStateCode = "-1";
                }
                msg += Environment.NewLine;
                return msg;
            }
            catch (Exception ex)
            {
                // Any exception, whether network, parse or a missing element, maps to "-1". The
                // exception text is appended to the log so the caller can show it.
                clientProfile.errStateCode = "-1";
                msg += ex.ToString() + Environment.NewLine;
                return msg;
            }
        }
        /// <summary>
        /// Sends the ICE information for the device identified by NewGetdeviceid, which Serverlogin
        /// sets, together with cusid and deviceticket, to the AAE "/aae/updateiceinfo" endpoint.
        /// Besides the codes keepalive knows, it names "3" (no device) and "8" (database error).
        /// </summary>
        public string Updateiceinfo(Data.ClientProfile clientProfile)
        {
            string msg = ""; 
            string str = "";
            try
            {

                 
                XmlDocument result_xml = new XmlDocument();
                Request.UpdateIceInfo aae_updateiceinfo = new Request.UpdateIceInfo(

                            clientProfile.cusid,
                            clientProfile.NewGetdeviceid,
                            clientProfile.deviceticket, clientProfile.iceinfo
                        );

                msg += "[ Updateiceinfo ]" + Environment.NewLine;
                // Calls iceinfo.ToString() while building the log. If iceinfo is null this throws
                // before any request is sent, and the catch reports "-1".
                msg += "iceinfo=" + clientProfile.iceinfo.ToString() + Environment.NewLine;
                msg += aae_updateiceinfo.ToString() + Environment.NewLine;

                // The request text is logged above and sent here. The same ToString() output is
                // used for both, so the log shows exactly the body that was posted.
                str = postData(clientProfile.aaespweb + "/aae/updateiceinfo", aae_updateiceinfo.ToString(), clientProfile);
                if (str == "")
                {
                    msg += "responseXML is NULL,  Fail" + Environment.NewLine;
                    return msg;
                }
                
                result_xml.LoadXml(str);
                // The raw reply is appended after LoadXml succeeds. Malformed replies are
                // therefore not logged verbatim; they appear only through the exception text in
                // the catch.
                msg += str.ToString() + Environment.NewLine;

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        msg += "Success" + Environment.NewLine;
                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "1")
                    { 
                        msg += "Authentication Fail" + Environment.NewLine;
                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "3")
                    {
                        msg += "No Device Exist" + Environment.NewLine;
                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "7")
                    {
                        msg += "Invalid xml document" + Environment.NewLine;
                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "8")
                    {
                        msg += "Database error" + Environment.NewLine;
                    }
                    else
                    {
                        msg += "Updateiceinfo Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                }
                else
                {
                    msg += "Updateiceinfo Fail" + Environment.NewLine;
                    clientProfile.errStateCode = "-1";
                }
                msg += Environment.NewLine;
                return msg;
            }
            catch (Exception ex)
            {
                msg += ex.ToString() + Environment.NewLine;
                clientProfile.errStateCode = "-1";
                return msg;
            }
        }
        /// <summary>
        /// Updates the name, description and NAT fields of the host device NewGetdeviceid through
        /// "/aae/updateprofile". updateprofileClient sends the same request for the client device
        /// id, and both log under the same "[ UpdateProfile ]" header.
        /// </summary>
        public string updateprofile(Data.ClientProfile clientProfile)
        {
            string msg = "";
            string str = "";
            try
            {

                 
                XmlDocument result_xml = new XmlDocument();
                Request.UpdateProfile aae_updateprofile = new Request.UpdateProfile(

                                                                        clientProfile.cusid,
                                                                        clientProfile.NewGetdeviceid,
                                                                        clientProfile.deviceticket, clientProfile.devicename,
                                                                        clientProfile.devicedesc,
                                                                        clientProfile.devicenat
                                                                     );

                msg += "[ UpdateProfile ]" + Environment.NewLine;
                 
                msg += aae_updateprofile.ToString() + Environment.NewLine;

                // The endpoint path has no trailing slash, unlike the service-portal paths used by
                // the attachable-area methods. Each base URL family keeps its own style.
                str = postData(clientProfile.aaespweb + "/aae/updateprofile", aae_updateprofile.ToString(), clientProfile);
                if (str == "")
                {
                    msg += "responseXML is NULL,  Fail" + Environment.NewLine;
                    return msg;
                }
                result_xml.LoadXml(str);
                msg += str.ToString() + Environment.NewLine;

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        msg += "Success" + Environment.NewLine;
                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "1")
                    {
                        msg += "Authentication Fail" + Environment.NewLine;
                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "2")
                    {
                        // Code "2" is named here but not in keepalive. The set of named codes
                        // differs per endpoint, and unnamed codes fall through to the generic
                        // branch.
                        msg += "Invalid Service ID" + Environment.NewLine;
                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "3")
                    {
                        msg += "No Device Exist" + Environment.NewLine;
                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "7")
                    {
                        msg += "Invalid xml document" + Environment.NewLine;
                    }
                    else
                    {
                        msg += "UpdateProfile Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;

                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                }
                else
                {
                    msg += "UpdateProfile Fail" + Environment.NewLine;
                    clientProfile.errStateCode = "-1";
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                msg += ex.ToString() + Environment.NewLine;
                clientProfile.errStateCode = "-1";
                return msg;
            }
        }
        /// <summary>
        /// Identical to updateprofile except that it identifies the device by NewGetdeviceidClient,
        /// which login fills from its reply. Calling it before login succeeds sends whatever that
        /// field held before.
        /// </summary>
        public string updateprofileClient(Data.ClientProfile clientProfile)
        {
            string msg = "";
            string str = "";
            try
            {
               
                XmlDocument result_xml = new XmlDocument();
                Request.UpdateProfile aae_updateprofile = new Request.UpdateProfile(
                                                                        clientProfile.cusid,
                                                                        clientProfile.NewGetdeviceidClient,
                                                                        clientProfile.deviceticket, clientProfile.devicename,
                                                                        clientProfile.devicedesc,
                                                                        clientProfile.devicenat
                                                                     );

                msg += "[ UpdateProfile ]" + Environment.NewLine;
          
                msg += aae_updateprofile.ToString() + Environment.NewLine;

                // Posts to the same endpoint as updateprofile. The server tells host and client
                // apart only by the device id carried in the request body.
                str = postData(clientProfile.aaespweb + "/aae/updateprofile", aae_updateprofile.ToString(), clientProfile);

                if (str == "")
                {
                    msg += "responseXML is NULL,  Fail" + Environment.NewLine;
                    return msg;
                }
                result_xml.LoadXml(str);
                msg += str.ToString() + Environment.NewLine;

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        msg += "Success" + Environment.NewLine;
                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "1")
                    {
                        msg += "Authentication Fail" + Environment.NewLine;
                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "2")
                    {
                        msg += "Invalid Service ID" + Environment.NewLine;
                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "3")
                    {
                        msg += "No Device Exist" + Environment.NewLine;
                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "7")
                    {
                        msg += "Invalid xml document" + Environment.NewLine;
                    }
                    else
                    {
                        msg += "UpdateProfile Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;

                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                }
                else
                {
                    msg += "UpdateProfile Fail" + Environment.NewLine;
                    clientProfile.errStateCode = "-1";
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                msg += ex.ToString() + Environment.NewLine;
                clientProfile.errStateCode = "-1";
                return msg;
            }
        }
        /// <summary>
        /// Posts oUser for device NewGetdeviceid to "/aae/userbindtodevice_update", using cusid and
        /// deviceticket from Serverlogin. Codes "0", "1", "7" and "8" are named; others are logged
        /// with their number.
        /// </summary>
        public string userbindtodevice_update(Data.ClientProfile clientProfile)
        {
            string msg = "";
            string str = "";
            try
            {

                 
                XmlDocument result_xml = new XmlDocument();

                Request.Userbindtodevice_update aae_userbindtodevice_update = new Request.Userbindtodevice_update(

                                                                       clientProfile.cusid, 
                                                                       clientProfile.NewGetdeviceid, 
                                                                       clientProfile.deviceticket, clientProfile.oUser
                                                                     ); 
                msg += "[ userbindtodevice_update ]" + Environment.NewLine;
                msg += aae_userbindtodevice_update.ToString() + Environment.NewLine;

                str = postData(clientProfile.aaespweb + "/aae/userbindtodevice_update", aae_userbindtodevice_update.ToString(), clientProfile);
               if (str == "")
                {
                    msg += "responseXML is NULL,  Fail" + Environment.NewLine;
                    return msg;
                }
                result_xml.LoadXml(str);
                msg += str.ToString() + Environment.NewLine;

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        msg += "Success" + Environment.NewLine;
                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "1")
                    {
                        msg += "Authentication Fail" + Environment.NewLine;
                    } 
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "7")
                    {
                        msg += "Invalid xml document" + Environment.NewLine;
                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "8")
                    {
                        msg += "Database error" + Environment.NewLine;
                    }
                    else
                    {
                        msg += "userbindtodevice_update Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;

                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                }
                else
                {
                    msg += "userbindtodevice_update Fail" + Environment.NewLine;
                    clientProfile.errStateCode = "-1";
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                msg += ex.ToString() + Environment.NewLine;
                clientProfile.errStateCode = "-1";
                return msg;
            }
        }
        #endregion //WAN DDNS Init

       
        #region  New WAN DDNS Init
        #region //ServicePortal

        /// <summary>
        /// Registers the host with the service portal. It sends the trimmed asusid, MD5Pwd,
        /// devicemanagerhost (filled by getservicearea), NewGetdeviceid, HomeServerName and the
        /// profile itself. On status "0" it keeps the new attachableareaid. Status "501" is
        /// accepted as an existing registration and is rewritten to "265" before callers see it.
        /// </summary>
        public string initattachablearea(Data.ClientProfile clientProfile)
        {
            // The start time is taken before the try so that both the success path and the catch
            // can measure the elapsed time for the sendQ row.
            DateTime tStart = DateTime.Now;
            TimeSpan ts;


            string msg = "";
            string str = "";

            try
            {


                XmlDocument result_xml = new XmlDocument();
                Request.InitattAchableArea aae_initattAchableArea = new Request.InitattAchableArea(
                                                                            clientProfile.asusid.Trim(),
                                                                            clientProfile.MD5Pwd,
                                                                            clientProfile.devicemanagerhost,
                                                                            clientProfile.NewGetdeviceid,
                                                                            clientProfile.HomeServerName,
                                                                            clientProfile
                                                                         );

                msg += "[ InitattAchableArea ]" + Environment.NewLine;
                // ToString() is what gets posted, while ToString2() is what gets logged below. The
                // two renderings of the request may differ, so the log is not always a byte copy
                // of the body.
                str = postData(clientProfile.serviceportal + "/member/initattachablearea/", aae_initattAchableArea.ToString(), clientProfile);

                msg += aae_initattAchableArea.ToString2() + Environment.NewLine;
                // str.ToString() runs before the empty check. When postData returned null this
                // throws at once, and the catch reports "-1".
                msg += str.ToString() + Environment.NewLine;

                if (str == "")
                {
                    msg += "responseXML is NULL,  Fail" + Environment.NewLine;
                    return msg;
                }



                result_xml.LoadXml(str);

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        // The success text written to the log is a non-English message. Only the
                        // log differs; the profile changes come from the attachableareaid line
                        // below.
                        msg += "註冊成功" + Environment.NewLine;

                 
                        // attachableareaid is read only on status "0". It must be present in a
                        // successful reply, or the NullReferenceException sends control to the
                        // catch.
                        clientProfile.attachableareaid = result_xml.DocumentElement.SelectSingleNode("attachableareaid").InnerText;

                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "501") //已經註冊過 不需要執行初始化的動作 直接繼續下一步
                    {
                        msg += "InitattAchableArea Fail ,status = 501 已經註冊過" + Environment.NewLine;

                    }
                    else
                    {

                        msg += "InitattAchableArea Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    // Traced: a reply with status "501" first sets errStateCode to "501", and the
                    // check below then replaces it with "265". Any other status is stored
                    // unchanged.
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    //轉為 old 的 265
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "501")
                    {

                        clientProfile.errStateCode = "265";
                    }


                }
                else
                {
                    msg += "InitattAchableArea Fail" + Environment.NewLine;
                    clientProfile.errStateCode = "-1";

                }
                // The timing row is only queued while the login sequence is still running. For a
                // call taking 1234.9 ms with status "0", the row is
                // "initattachablearea,0,<yyyy-MM-dd HH:mm:ss>,1234", because the (int) cast
                // truncates the milliseconds.
                if (!clientProfile.isloginfinish)
                {
                    ts = DateTime.Now - tStart;

                    clientProfile.sendQ.Add("initattachablearea" + "," + result_xml.DocumentElement.SelectSingleNode("status").InnerText + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString());
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                clientProfile.errStateCode = "-1";
                msg += "Fail" + ex.ToString() + Environment.NewLine;

                if (!clientProfile.isloginfinish)
                {
                    ts = DateTime.Now - tStart;
                    // In the exception path the status column is the literal "-1", because the
                    // reply may not have been parsed at all.
                    clientProfile.sendQ.Add("initattachablearea" + "," + "-1" + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString());
                }
                return msg;
            }
        }
        /// <summary>
        /// Fetches the user's attachable areas from the service portal using the trimmed asusid and
        /// MD5Pwd. On success it rebuilds laas as attachableareaid to accesscode pairs and loads
        /// the area fields the AAE calls need. Every per-area field is overwritten on each loop
        /// pass, so after the loop they describe the last area node in the reply, while laas keeps
        /// them all.
        /// </summary>
        public string listattachablearea(Data.ClientProfile clientProfile)
        {
            DateTime tStart = DateTime.Now;
            TimeSpan ts;
            string msg = "";
            string str = "";

            try
            {
                // Without MD5Pwd no request is sent. The method sets errStateCode to "2", returns
                // the bare word "Fail" instead of a log, and queues no timing row.
                if (String.IsNullOrEmpty(clientProfile.MD5Pwd))
                {
                    clientProfile.errStateCode = "2";
                    return "Fail";

                }


                XmlDocument result_xml = new XmlDocument();
                Request.ListattAchableArea aae_login = new Request.ListattAchableArea(
                                                            clientProfile.asusid.Trim(),
                                                            clientProfile.MD5Pwd
                                                         );

                msg += "[ ListattAchableArea ]" + Environment.NewLine;
                str = postData(clientProfile.serviceportal + "/member/listattachablearea/", aae_login.ToString(), clientProfile);

                msg += aae_login.ToString2() + Environment.NewLine;
                msg += str.ToString() + Environment.NewLine;

                if (str == "")
                {
                    msg += "responseXML is NULL, Fail" + Environment.NewLine;
                    return msg;
                }
                result_xml.LoadXml(str);

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {


                        // The "//attachablearea" XPath matches elements at any depth, not only
                        // direct children of the root. Zero matches leaves laas empty and the
                        // per-area fields unchanged.
                        XmlNodeList attachableareaList = result_xml.SelectNodes("//attachablearea");

                        // laas is cleared only on a successful reply. A failed call keeps the
                        // previous list.
                        clientProfile.laas.Clear();

                        for (int i = 0; i < attachableareaList.Count; i++)
                        {
                            clientProfile.devicename = attachableareaList[i].SelectSingleNode("attachableareaname").InnerText;
                            msg += "attachableareaid = " + attachableareaList[i].SelectSingleNode("attachableareaid").InnerText + Environment.NewLine;
                            msg += "accesscode = " + attachableareaList[i].SelectSingleNode("accesscode").InnerText + Environment.NewLine;
                            clientProfile.accesscode = attachableareaList[i].SelectSingleNode("accesscode").InnerText;
                            // Each area adds one pair keyed by its attachableareaid. Another call
                            // to this method clears the list first, so entries never pile up
                            // across calls.
                            clientProfile.laas.Add(attachableareaList[i].SelectSingleNode("attachableareaid").InnerText, attachableareaList[i].SelectSingleNode("accesscode").InnerText);

                            //deviceid
                            clientProfile.attachableareaid = attachableareaList[i].SelectSingleNode("attachableareaid").InnerText;
                            // deviceid receives areaguid. attachableareaheartbeat later sends this
                            // value.
                            clientProfile.deviceid = attachableareaList[i].SelectSingleNode("areaguid").InnerText;


                            msg += "areaguid = " + attachableareaList[i].SelectSingleNode("areaguid").InnerText + Environment.NewLine;
                            msg += "deviceidMD5 = " + clientProfile.hashstring(attachableareaList[i].SelectSingleNode("areaguid").InnerText).ToLower() + Environment.NewLine;
                            // Traced: for areaguid "X", deviceidMD5 becomes hashstring("X") forced
                            // to lower case. keepalive sends this as its device id, so any change
                            // to casing here changes what the server receives.
                            clientProfile.deviceidMD5 = clientProfile.hashstring(attachableareaList[i].SelectSingleNode("areaguid").InnerText).ToLower();

                            //加上https://主機名稱
                            clientProfile.aaespweb = "https://" + attachableareaList[i].SelectSingleNode("devicemanagerhost").InnerText;
                            clientProfile.NewGetdeviceidHost = attachableareaList[i].SelectSingleNode("areaguid").InnerText;


                        }

                        // expiredtime is read from the root on success and stored as text. If it
                        // is absent, the whole call ends in the catch even though the areas were
                        // already copied.
                        clientProfile.endtime = result_xml.DocumentElement.SelectSingleNode("expiredtime").InnerText;




                    }
                    else
                    {

                        msg += "ListattAchableArea Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;


                }
                else
                {
                    msg += "ListattAchableArea Fail" + Environment.NewLine;
                    clientProfile.errStateCode = "-1";

                }
                // isStateTwo lets only the first call of a login record a row. This row sets
                // logintotaltime to its own duration instead of adding to it, so it starts the
                // running total that getservicearea, the login methods, listprofile and
                // wakeupdevice then add to.
                if (!clientProfile.isloginfinish && !clientProfile.isStateTwo)
                {
                    clientProfile.isStateTwo = true;
                    ts = DateTime.Now - tStart;
                    clientProfile.sendQ.Add("listattachablearea" + "," + result_xml.DocumentElement.SelectSingleNode("status").InnerText + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString());
                    clientProfile.logintotaltime = (int)ts.TotalMilliseconds;
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                clientProfile.errStateCode = "-1";
                msg += "Fail " + ex.ToString() + Environment.NewLine;

                // The exception path is guarded by the separate flag isStateZone, which it sets
                // after queuing its "-1" row. A later failure therefore records nothing until that
                // flag is reset elsewhere.
                if (!clientProfile.isloginfinish && !clientProfile.isStateZone)
                {
                    ts = DateTime.Now - tStart;
                    clientProfile.sendQ.Add("listattachablearea" + "," + "-1" + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString());
                    clientProfile.logintotaltime = (int)ts.TotalMilliseconds;
                    clientProfile.isStateZone = true;
                }

                return msg;
            }
        }
        /// <summary>
        /// 3.8.	Reset Credential for attachable area
        /// </summary>
        /// <param name="clientProfile"></param>
        /// <returns></returns>
        public string resetattachablearea(Data.ClientProfile clientProfile)
        {
            // Sends the trimmed asusid, MD5Pwd and the current attachableareaid to
            // "/member/resetattachablearea/". Only errStateCode and the log change.
            // attachableareaid must come from initattachablearea or listattachablearea first.
            string msg = "";
            string str = "";
            try
            {

                XmlDocument result_xml = new XmlDocument();

                Request.ResetattAchableArea aae_resetattachablearea = new Request.ResetattAchableArea(
                                                                            clientProfile.asusid.Trim(),
                                                                            clientProfile.MD5Pwd,
                                                                            clientProfile.attachableareaid
                                                                         );
                msg += "[ ResetattAchableArea ]" + Environment.NewLine;
                str = postData(clientProfile.serviceportal + "/member/resetattachablearea/", aae_resetattachablearea.ToString(), clientProfile);
                msg += aae_resetattachablearea.ToString() + Environment.NewLine;
                // The reply is logged before the empty check, so a null reply throws here and is
                // reported by the catch.
                msg += str.ToString() + Environment.NewLine;

                if (str == "")
                {
                    msg += "responseXML is NULL, Fail" + Environment.NewLine;
                    return msg;
                }
                result_xml.LoadXml(str);

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {


                        msg += "ResetattAchableArea Success , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    else
                    {

                        msg += "ResetattAchableArea Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;


                }
                else
                {
                    msg += "ResetattAchableArea Fail" + Environment.NewLine;
                    clientProfile.errStateCode = "-1";
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                clientProfile.errStateCode = "-1";
                msg += "Fail " + ex.ToString() + Environment.NewLine;
                return msg;
            }
        }
        /// <summary>
        /// Removes the account in delmember from the attachable area attachableareaid, using the
        /// trimmed asusid and MD5Pwd. On status "0" it also shows a modal confirmation box.
        /// </summary>
        public string deleteattachableareamember(Data.ClientProfile clientProfile)
        {
            string msg = "";
            string str = "";
            try
            {

                XmlDocument result_xml = new XmlDocument();

                Request.DeleteattachableareaMembe aae_deleteattachableareamember = new Request.DeleteattachableareaMembe(
                                                                            clientProfile.asusid.Trim(),
                                                                            clientProfile.MD5Pwd,
                                                                            clientProfile.attachableareaid,
                                                                            clientProfile.delmember
                                                                         );
                msg += "[ DeleteattachableareaMembe ]" + Environment.NewLine;
                str = postData(clientProfile.serviceportal + "/member/deleteattachableareamember/", aae_deleteattachableareamember.ToString(), clientProfile);
                msg += aae_deleteattachableareamember.ToString() + Environment.NewLine;

                // Uses IsNullOrEmpty, so a null from postData also returns early here instead of
                // throwing. In that case errStateCode is left unchanged.
                if (String.IsNullOrEmpty(str))
                {
                    msg += "responseXML is NULL, Fail" + Environment.NewLine;
                    return msg;
                }
                result_xml.LoadXml(str);
                msg += str.ToString() + Environment.NewLine;

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {


                        msg += "DeleteattachableareaMembe Success , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                        // MessageBox.Show blocks the calling thread until the user closes the box,
                        // so a caller on a worker thread waits on user input before the method
                        // returns.
                        MessageBox.Show("Delete the member successfully");
                    }
                    else
                    {

                        msg += "DeleteattachableareaMembe Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;

                }
                else
                {
                    msg += "DeleteattachableareaMembe Fail" + Environment.NewLine;
                    clientProfile.errStateCode = "-1";
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                clientProfile.errStateCode = "-1";
                msg += "Fail " + ex.ToString() + Environment.NewLine;
                return msg;
            }

        }
        /// <summary>
        /// Lists the members of an attachable area from the localgetway base URL, authenticated by
        /// the trimmed asusid and accesscode. accesscode is set by listattachablearea. On success
        /// Members and usedspace are rebuilt together and isexpire may be refreshed.
        /// </summary>
        public string listattachablemember(Data.ClientProfile clientProfile)
        {
            string msg = "";
            string str = "";
            try
            {

                XmlDocument result_xml = new XmlDocument();

                Request.ListattachableMember aae_listattachablemember = new Request.ListattachableMember(
                                                                            clientProfile.asusid.Trim(),
                                                                            clientProfile.accesscode
                                                                         );
                msg += "[ ListattachableMember ]" + Environment.NewLine;
                str = postData(clientProfile.localgetway + "/member/listattachablemember/", aae_listattachablemember.ToString(), clientProfile);
                msg += aae_listattachablemember.ToString() + Environment.NewLine;

                if (String.IsNullOrEmpty(str))
                {
                    msg += "responseXML is NULL, Fail" + Environment.NewLine;
                    return msg;
                }
                result_xml.LoadXml(str);
                msg += str.ToString() + Environment.NewLine;

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        // Both lists are cleared and then appended in the same loop, so index i of
                        // Members and index i of usedspace always describe the same member node.
                        clientProfile.Members.Clear();
                        clientProfile.usedspace.Clear(); //相關所使用的容量
                        XmlNodeList results = result_xml.SelectNodes("//member");
                        string memberstr;
                        string usedspacestr;
                        foreach (XmlNode result in results)
                        {
                            memberstr = result.SelectSingleNode("userid").InnerText;
                            clientProfile.Members.Add(memberstr);
                            msg += "member : " + memberstr + Environment.NewLine;
                            //取得使用量
                            usedspacestr = result.SelectSingleNode("usedspace").InnerText;
                            clientProfile.usedspace.Add(usedspacestr);
                            msg += "usedspace : " + usedspacestr + Environment.NewLine;

                        }
             
                        // isexpired must be present on success, but an empty value leaves isexpire
                        // at its previous setting. Non-empty values are trimmed before they are
                        // stored.
                        if (!String.IsNullOrEmpty(result_xml.DocumentElement.SelectSingleNode("isexpired").InnerText))
                        {
                            msg += "isexpired ="  + result_xml.DocumentElement.SelectSingleNode("isexpired").InnerText; 
                            clientProfile.isexpire = result_xml.DocumentElement.SelectSingleNode("isexpired").InnerText.Trim();
                        }

                        msg += "ListattachableMember Success , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    else
                    {

                        msg += "ListattachableMember Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;

                }
                else
                {
                    msg += "ListattachableMember Fail" + Environment.NewLine;
                    clientProfile.errStateCode = "-1";
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                clientProfile.errStateCode = "-1";
                msg += "Fail " + ex.ToString() + Environment.NewLine;
                return msg;
            }

        }
        /// <summary>
        /// Lists purchased items from servicegw using the trimmed asusid and token, so
        /// requestservicegateway and requestToken must have filled those fields. Only items whose
        /// type is exactly "HomeCloud" have their endtime written to the log; nothing besides
        /// errStateCode is stored.
        /// </summary>
        public string listmerchandise(Data.ClientProfile clientProfile)
        {
            string msg = "";
            string str = "";
            try
            {

                XmlDocument result_xml = new XmlDocument();

                Request.ListMerchanDise aae_listmerchandise = new Request.ListMerchanDise(clientProfile.asusid.Trim(),
                                                                                            clientProfile.token);

                msg += "[ ListMerchanDise ]" + Environment.NewLine;
                str = postData(clientProfile.servicegw + "/member/listmerchandise/", aae_listmerchandise.ToString(), clientProfile);
                msg += aae_listmerchandise.ToString2() + Environment.NewLine;
                msg += str.ToString() + Environment.NewLine;

                if (str == "")
                {
                    msg += "responseXML is NULL,  Fail" + Environment.NewLine;
                    return msg;
                }
                result_xml.LoadXml(str);

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        XmlNodeList results = result_xml.SelectNodes("//merchandise");
                        foreach (XmlNode result in results)
                        {
                            // The comparison is case-sensitive. Each matching item appends its
                            // endtime without a separator, so several matches run together in the
                            // log.
                            if (result.SelectSingleNode("type").InnerText == "HomeCloud")
                            {
                                msg += "endtime : " + result.SelectSingleNode("endtime").InnerText;
                            }
                        }
                    }
                    else
                    {

                        msg += "ListMerchanDise Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;

                }
                else
                {
                    clientProfile.errStateCode = "-1";
                    msg += "ListMerchanDise Fail";
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                clientProfile.errStateCode = "-1";
                msg += "  Fail " + ex.ToString() + Environment.NewLine;
                return msg;
            }
        }
        /// <summary>
        /// Obtains a service-gateway token. It fills servicegw first if it is empty, falls back to
        /// the token saved under "token" when the profile has none, and posts asusid, MD5Pwd,
        /// progkey and that token. A successful reply replaces the token in both the profile and
        /// the saved value, so the next run starts from it.
        /// </summary>
        public string requestToken(Data.ClientProfile clientProfile)
        {
            string str;
            string msg = "";
            try
            {


                XmlDocument result_xml = new XmlDocument();
                msg += "[ requestToken ]" + Environment.NewLine;
                

                if (String.IsNullOrEmpty(clientProfile.servicegw))
                {
                    // The nested call's log text is discarded, and it overwrites errStateCode.
                    // That code is then replaced again by this method's own result.
                    requestservicegateway(clientProfile);
                }
                //從 RegistryKeys 取出Token
                if (String.IsNullOrEmpty(clientProfile.token))
                {
                    // The stored token is only a fallback. A token already on the profile always
                    // takes priority and is sent as is.
                    if(!String.IsNullOrEmpty(RegistryKeys.GetRegistryKey("token")))
                    { 
                    clientProfile.token = RegistryKeys.GetRegistryKey("token");
                    }
                
                }

                Request.AcquireTokenRequest aae_aquiretokenrequest = new Request.AcquireTokenRequest(clientProfile.asusid,
                                                            clientProfile.MD5Pwd,
                                                            clientProfile.progkey,
                                                            clientProfile.token);

                str = postData(clientProfile.servicegw + "/member/requesttoken/", aae_aquiretokenrequest.ToString(), clientProfile);
                msg += aae_aquiretokenrequest.ToString2() + Environment.NewLine;
                msg += str.ToString() + Environment.NewLine;

                if (String.IsNullOrEmpty(str))
                {
                    msg += "responseXML is NULL,  Fail" + Environment.NewLine;
                    return msg;
                }
                result_xml.LoadXml(str);

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {

                        msg += "token : " + result_xml.DocumentElement.SelectSingleNode("token").InnerText;
                        clientProfile.token = result_xml.DocumentElement.SelectSingleNode("token").InnerText;
                        // Persisting here is what lets the fallback above find a token on a later
                        // start. obtaintoken does not write this saved value.
                        RegistryKeys.SetRegistryKey("token", clientProfile.token);
                    }
                    else
                    {

                        msg += "requestToken Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                }
                else
                {
                    clientProfile.errStateCode = "-1";
                    msg += "requestToken Fail";
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                clientProfile.errStateCode = "-1";
                msg += "  Fail " + ex.ToString() + Environment.NewLine;
                return msg;
            }
        }
        /// <summary>
        /// Obtains a token from the PWSgw base URL using the trimmed asusid and accesscode. It
        /// records a timing row on every path while isloginfinish is false. It calls
        /// requestservicegateway when servicegw is empty, although the post itself goes to PWSgw.
        /// On status "0" the token is copied to the profile only, not saved.
        /// </summary>
        public string obtaintoken(Data.ClientProfile clientProfile)
        {
            DateTime tStart = DateTime.Now;
            TimeSpan ts;

            string msg = "";
            string str = "";

            try
            {
                XmlDocument result_xml = new XmlDocument();
                Request.ObtainToken aae_obtaintoken = new Request.ObtainToken(clientProfile.asusid.Trim(),
                                                                                clientProfile.accesscode);

                msg += clientProfile.PWSgw + System.Environment.NewLine;

                msg += "[ ObtainToken ]" + Environment.NewLine;

                if (String.IsNullOrEmpty(clientProfile.servicegw))
                {
                    requestservicegateway(clientProfile);
                }
                // Blocks the calling thread for 1000 ms before posting, on every call.
                System.Threading.Thread.Sleep(1000);

                str = postData(clientProfile.PWSgw + "/member/obtaintoken/", aae_obtaintoken.ToString(), clientProfile);
                msg += aae_obtaintoken.ToString2() + Environment.NewLine;

                string aletastr = "";
                // Handles both "" and null. On a null reply postData has stored the exception text
                // in posterror, which is copied into the log here.
                if (String.IsNullOrEmpty(str))
                {

                    if (!String.IsNullOrEmpty(clientProfile.posterror))
                    {
                        msg += clientProfile.posterror + Environment.NewLine;
                        string str2 = clientProfile.posterror;
                        if (!String.IsNullOrEmpty(str2)) {
                            if (str2.Length > 100) {
                                str2 = str2.Substring(0, 100);
                            }
                        }

                    }

                    // posterror is cleared after use so a later failure does not show this call's
                    // error again.
                    clientProfile.posterror = "";
                    msg += "responseXML is NULL,  Fail" + Environment.NewLine;
                    clientProfile.errStateCode = "-1";

     
                    if (!clientProfile.isloginfinish)
                    {
                        ts = DateTime.Now - tStart;
                        // aletastr is still empty on this path, so the shorter four-column row is
                        // queued with errStateCode "-1".
                        if (!String.IsNullOrEmpty(aletastr))
                        {
                            clientProfile.sendQ.Add("obtaintoken" + "," + clientProfile.errStateCode + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString() + "," + aletastr);
                        }
                        else
                        {
                            clientProfile.sendQ.Add("obtaintoken" + "," + clientProfile.errStateCode + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString());
                        }
                    }
                    return msg;

                }
                msg += str.ToString() + Environment.NewLine;

                result_xml.LoadXml(str);

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {

                        msg += "token : " + result_xml.DocumentElement.SelectSingleNode("token").InnerText;
                        // Unlike requestToken, the token from this endpoint is not saved and lives
                        // only on the profile.
                        clientProfile.token = result_xml.DocumentElement.SelectSingleNode("token").InnerText;
                    }
                    else
                    {

                        msg += "ObtainToken Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                }
                else
                {
                    clientProfile.errStateCode = "-1";
                    msg += "ObtainToken Fail";
                    if (String.IsNullOrEmpty(aletastr))
                    {
                        aletastr = "ObtainToken Fail responseXML is NULL";
                    }
                }
                // The row's status column is errStateCode, the reply's status or "-1", rather than
                // a fresh read of the XML. That keeps the row valid even when the parse branch
                // fails.
                if (!clientProfile.isloginfinish)
                    {
                        ts = DateTime.Now - tStart;
                        if (!String.IsNullOrEmpty(aletastr))
                        {
                            clientProfile.sendQ.Add("obtaintoken" + "," + clientProfile.errStateCode + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString() + "," + aletastr);
                        }
                        else
                        {
                            clientProfile.sendQ.Add("obtaintoken" + "," + clientProfile.errStateCode + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString());
                        }

                    }
                msg += Environment.NewLine;
                return msg;
            }
            catch (Exception ex)
            {
                clientProfile.errStateCode = "-1";
                if (!clientProfile.isloginfinish)
                {
                    ts = DateTime.Now - tStart;
                    // The exception text is cut to its first 100 characters before becoming the
                    // fifth column. A 350-character trace yields a 100-character column.
                    string str2 = ex.ToString();
                    if (!String.IsNullOrEmpty(str2))
                    {
                        if (str2.Length > 100)
                        {
                            str2 = str2.Substring(0, 100);
                        }
                    }
                    clientProfile.sendQ.Add("obtaintoken" + "," + clientProfile.errStateCode + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString() + "," + str2);
                }
                msg += "  Fail " + ex.ToString() + Environment.NewLine;
                return msg;
            }
        }
        public string requestservicegateway(Data.ClientProfile clientProfile)
        {
            string msg = "";
            string str = "";
            try
            {

                XmlDocument result_xml = new XmlDocument();
                Request.RequestServiceGatewayRequest aae_obtaintoken = new Request.RequestServiceGatewayRequest(clientProfile.asusid,
                                                                    clientProfile.MD5Pwd);

                msg += "[ RequestServiceGatewayRequest ]" + Environment.NewLine;

                str = postData(clientProfile.serviceportal + "/member/requestservicegateway/", aae_obtaintoken.ToString(), clientProfile);

                msg += str.ToString() + Environment.NewLine;

                if (String.IsNullOrEmpty(str))
                {
                    msg += "responseXML is NULL,  Fail" + Environment.NewLine;
                    return msg;
                }



                result_xml.LoadXml(str);

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        msg += "servicegateway : https://" + result_xml.DocumentElement.SelectSingleNode("servicegateway").InnerText;
                        clientProfile.servicegw = "https://" + result_xml.DocumentElement.SelectSingleNode("servicegateway").InnerText;

                    }
                    else
                    {


                        msg += "RequestServiceGatewayRequest Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                }
                else
                {
                    clientProfile.errStateCode = "-1";
                    msg += "RequestServiceGatewayRequest Fail";
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                // Clearing servicegw on failure makes the next requestToken or obtaintoken call
                // see it as empty and request the gateway again.
                clientProfile.servicegw = "";
                clientProfile.errStateCode = "-1";
                msg += "  Fail " + ex.ToString() + Environment.NewLine;
                return msg;
            }
        }
        /// <summary>
        /// Reports liveness of the attachable area identified by deviceid, the areaguid from
        /// listattachablearea, with the trimmed asusid and MD5Pwd. On status "0"
        /// attachableareastate is updated from the reply.
        /// </summary>
        public string attachableareaheartbeat(Data.ClientProfile clientProfile)
        {
            string msg = "";
            string str = "";
            try
            {

                XmlDocument result_xml = new XmlDocument();
                Request.AttachableAreaheartBeat aae_attachableareaheartbeat = new Request.AttachableAreaheartBeat(clientProfile.asusid.Trim(),
                                                                            clientProfile.MD5Pwd, clientProfile.deviceid
                                                );

                msg += "[ AttachableAreaheartBeat ]" + Environment.NewLine;

                str = postData(clientProfile.serviceportal + "/member/attachableareaheartbeat/", aae_attachableareaheartbeat.ToString(), clientProfile);

                msg += aae_attachableareaheartbeat.ToString2() + Environment.NewLine;
                msg += str.ToString() + Environment.NewLine;

                if (str == "")
                {
                    msg += "responseXML is NULL,  Fail" + Environment.NewLine;
                    return msg;
                }



                result_xml.LoadXml(str);

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        msg += "attachableareastate : " + result_xml.DocumentElement.SelectSingleNode("attachableareastate").InnerText;
                        clientProfile.attachableareastate = result_xml.DocumentElement.SelectSingleNode("attachableareastate").InnerText;

                    }
                    else
                    {


                        msg += "AttachableAreaheartBeat Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                }
                else
                {

                    clientProfile.errStateCode = "-1";
                    msg += "AttachableAreaheartBeat Fail";
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {

                clientProfile.errStateCode = "-1";
                msg += "  Fail " + ex.ToString() + Environment.NewLine;
                return msg;
            }

        }
        /// <summary>
        /// AAEServer與DeviceManager的登入
        /// </summary>
        public string getservicearea(Data.ClientProfile clientProfile)
        {
            // Asks the AAE server which service area the account belongs to, sending the trimmed
            // asusid and the password field, not MD5Pwd. On status "0" devicemanagerhost takes the
            // returned value, which initattachablearea then sends. Its duration is added to
            // logintotaltime.
            DateTime tStart = DateTime.Now;
            TimeSpan ts;

            string msg = "";
            string str = "";

            try
            {

                XmlDocument result_xml = new XmlDocument();
                Request.GetServiceArea aae_getservicearea = new Request.GetServiceArea(
                                                                            clientProfile.asusid.Trim(),
                                                                            clientProfile.password
                                                                         );


                msg += "[ GetServiceArea ]" + Environment.NewLine;

                str = postData(clientProfile.aaespweb + "/aae/getservicearea", aae_getservicearea.ToString(), clientProfile);

                msg += aae_getservicearea.ToString2() + Environment.NewLine;

                if (str == "")
                {
                    msg += "responseXML is NULL,  Fail" + Environment.NewLine;
                    return msg;
                }
                // Here the reply is logged only after the empty check. A null reply therefore
                // throws inside LoadXml rather than at ToString.
                msg += str.ToString() + Environment.NewLine;

                result_xml.LoadXml(str);

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        msg += "servicearea : " + result_xml.DocumentElement.SelectSingleNode("servicearea").InnerText;
                        clientProfile.devicemanagerhost = result_xml.DocumentElement.SelectSingleNode("servicearea").InnerText;
                    }
                    else
                    {


                        msg += "GetServiceArea Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;

                }
                else
                {
                    clientProfile.errStateCode = "-1";
                    msg += "GetServiceArea Fail";
                }
                if (!clientProfile.isloginfinish)
                {
                    ts = DateTime.Now - tStart;
                    clientProfile.sendQ.Add("getservicearea" + "," + result_xml.DocumentElement.SelectSingleNode("status").InnerText + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString());
                    // Adds to logintotaltime instead of setting it, so this duration is counted on
                    // top of the one listattachablearea started with.
                    clientProfile.logintotaltime = clientProfile.logintotaltime + (int)ts.TotalMilliseconds;
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                clientProfile.errStateCode = "-1";
                msg += "  Fail " + ex.ToString() + Environment.NewLine;

                if (!clientProfile.isloginfinish)
                {
                    ts = DateTime.Now - tStart;
                    clientProfile.sendQ.Add("getservicearea" + "," + "-1" + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString());
                    clientProfile.logintotaltime = clientProfile.logintotaltime + (int)ts.TotalMilliseconds; 
                }
                return msg;
            }
        }
        /// <summary>
        /// Checks an RSS update feed and, if an item offers a new build, asks the user whether to
        /// install it. On Yes it downloads the file and starts it. The request carries the trimmed
        /// asusid and this assembly's file version in both the body and the query. Success leaves
        /// errStateCode untouched; only the non-XML branch and exceptions set "-1".
        /// </summary>
        public string autoUpdate(Data.ClientProfile clientProfile)
        {
            string msg = "";
            string str = "";
            try
            {

                XmlDocument result_xml = new XmlDocument();

                Request.AutoUpdate aae_login = new Request.AutoUpdate(clientProfile.asusid.Trim(), FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion.ToString()); 

                string rUrl = (RegistryKeys.GetRegistryKey("autoupdateurl") ?? "http://update.example") + "/gus/homecloudserver/server/?id=%" + clientProfile.asusid.Trim() + "%&v=%" + FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion.ToString() + "%";

                msg += "[ autoupdate ]" + Environment.NewLine;

                str = postData(rUrl, aae_login.ToString(), clientProfile);

                msg += aae_login.ToString() + Environment.NewLine;
                msg += str.ToString() + Environment.NewLine;

                if (str == "")
                {
                    msg += "responseXML is NULL,  Fail" + Environment.NewLine;
                    return msg;
                }

                result_xml.LoadXml(str);

                if (result_xml != null)
                {

                    XmlNodeList nodeList, rssList;
                    string link = "";
                    string guid = "";
                    string description = "";
                    // The download always goes to the same file name under the per-user local
                    // application data folder, so each update reuses one path.
                    string tempPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\asushomecloud" + "\\tempfilepath.exe";
                    nodeList = result_xml.SelectNodes("rss");
                    // The document root must be an rss element holding a channel. Otherwise
                    // Item(0) or SelectSingleNode returns null, the next step throws, and the
                    // catch reports "-1".
                    rssList = nodeList.Item(0).SelectSingleNode("channel").SelectNodes("item");
                    // Every item overwrites link, guid and description, so only the last item in
                    // the channel is offered. Each item must contain all three elements.
                    foreach (XmlNode useNode in rssList)
                    {
                        link = useNode.SelectSingleNode("link").InnerText.Trim();
                        guid = useNode.SelectSingleNode("guid").InnerText.Trim();
                        description = useNode.SelectSingleNode("description").InnerText.Trim();

                    }
                    // If the last item lacks a link or guid, nothing is offered and the method
                    // just returns its log.
                    if (link == "" || guid == "")
                    {
                    }
                    else
                    {

                        // The modal Yes/No box blocks the caller until answered. Only Yes
                        // downloads and launches; No does nothing.
                        if (MessageBox.Show(description, "new version", MessageBoxButtons.YesNo) == DialogResult.Yes)
                        {
                            WebClient client = new WebClient();
                            // DownloadFile is synchronous, so the method does not return until the
                            // whole file is written.
                            client.DownloadFile(link, tempPath);

                            Process process = new Process();
                            process.StartInfo.FileName = tempPath;
                            // UseShellExecute true starts the file through the shell, as if the
                            // user had opened it. The method does not wait for it to exit.
                            process.StartInfo.UseShellExecute = true;
                            process.Start();
                        }
                        else
                        {
                        }

                    }
                }
                else
                {
                    clientProfile.errStateCode = "-1";
                    msg += "autoupdate GetServiceArea Fail";
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                clientProfile.errStateCode = "-1";
                msg += "  Fail " + ex.ToString() + Environment.NewLine;
                return msg;
            }
        }

        /// <summary>
        /// Runs the same feed request as autoUpdate without any UI and returns what it found. A
        /// usable item yields its link. An item missing link or guid yields "", an unparsable reply
        /// or an exception yields "fail", and an empty reply yields the log text. downloadVersion
        /// receives the guid of the last item read and keeps its old value when the channel has no
        /// items.
        /// </summary>
        public string autoUpdateURL(Data.ClientProfile clientProfile, ref string downloadVersion)
        {
            string msg = "";
            string str = "";
            try
            {

                // Turns a null asusid into "" so the Trim call and the URL concatenation below
                // cannot throw. An existing value is left unchanged.
                if (String.IsNullOrEmpty(clientProfile.asusid))
                {
                    clientProfile.asusid = "";
                }

                XmlDocument result_xml = new XmlDocument();

                Request.AutoUpdate aae_login = new Request.AutoUpdate(clientProfile.asusid, FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion.ToString()); 

                string rUrl = (RegistryKeys.GetRegistryKey("autoupdateurl") ?? "http://update.example") + "/gus/homecloudserver/server/?id=%" + clientProfile.asusid.Trim() + "%&v=%" + FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion.ToString() + "%";

                msg += "[ autoupdate ]" + Environment.NewLine;

                str = postData(rUrl, aae_login.ToString(), clientProfile);

                msg += aae_login.ToString() + Environment.NewLine;
                msg += str.ToString() + Environment.NewLine;

                if (str == "")
                {
                    msg += "responseXML is NULL,  Fail" + Environment.NewLine;
                    return msg;
                }

                result_xml.LoadXml(str);

                if (result_xml != null)
                {

                    XmlNodeList nodeList, rssList;
                    string link = "";
                    string guid = "";
                    string description = "";
                    string tempPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\asushomecloud" + "\\tempfilepath.exe";
                    nodeList = result_xml.SelectNodes("rss");
                    rssList = nodeList.Item(0).SelectSingleNode("channel").SelectNodes("item");
                    foreach (XmlNode useNode in rssList)
                    {
                        link = useNode.SelectSingleNode("link").InnerText.Trim();
                        guid = useNode.SelectSingleNode("guid").InnerText.Trim();
                        // Set inside the loop, so with several items downloadVersion ends up as
                        // the last item's guid, which matches the link returned below.
                        downloadVersion = guid;
                        description = useNode.SelectSingleNode("description").InnerText.Trim();

                    }
                    if (link == "" || guid == "")
                    {
                        return "";
                    }
                    else
                    {
                        return link;
                    }
                }
                else
                {
                    return "fail";
                }
            }
            catch (Exception)
            {
                // Exceptions return "fail" without touching errStateCode or the log, unlike the
                // other methods in this class.
                return "fail";
            }
        }
        #endregion //ServicePortal
        #region //AAE Server
        /// <summary>
        /// Logs in the host to the AAE server. A hardware address and a device id are fixed on the
        /// first run by saving them and then reused on every later run. On status "0" it stores
        /// cusid, userticket, deviceticket, its expiry, the host device id (also saved under
        /// "gdid") and the relay, STUN and TURN lists. Its duration is added to logintotaltime.
        /// </summary>
        public string Serverlogin(Data.ClientProfile clientProfile)
        {
            DateTime tStart = DateTime.Now;
            TimeSpan ts;
            string msg = "";
            string str = "";

            try
            {


                XmlDocument result_xml = new XmlDocument();
                // The adapter list is always read, but it is used only when no address was saved
                // under "nci" yet.
                List<string> nics = NIC.GETNIC();

                if (String.IsNullOrEmpty(RegistryKeys.GetRegistryKey("nci"))) {
                    // First run with no network adapters: returns without posting. errStateCode
                    // keeps its previous value and no timing row is queued.
                    if (nics.Count < 1)
                    {
                        msg += "no NetworkInterface" + Environment.NewLine;
                        return msg;
                    }

                    // Takes the first string NIC.GETNIC returned and saves it, so later runs keep
                    // this value even if the adapter order or set changes.
                    clientProfile.HCMAC = nics[0];
                    msg += "HCMAC ====== " + clientProfile.HCMAC + Environment.NewLine;
                    RegistryKeys.SetRegistryKey("nci", clientProfile.HCMAC);
                }
                else
                {
                    clientProfile.HCMAC = RegistryKeys.GetRegistryKey("nci");
                }

                // The first run saves NewSetdeviceid under "nsdid". Every run, including the
                // first, then sends the saved value, so a later change to NewSetdeviceid is not
                // sent.
                if (String.IsNullOrEmpty(RegistryKeys.GetRegistryKey("nsdid")))
                {
                    RegistryKeys.SetRegistryKey("nsdid", clientProfile.NewSetdeviceid);
                }
                else
                { 
                    msg += "SetDeviceID ====== " + RegistryKeys.GetRegistryKey("nsdid") + Environment.NewLine;
                }

                Request.Login aae_login = new Request.Login(
                                                            clientProfile.asusid.Trim(),
                                                            clientProfile.password,
                                                             RegistryKeys.GetRegistryKey("nsdid"),
                                                             clientProfile.devicename
                                                          );

                msg += "[ Login ]" + Environment.NewLine;
                str = postData(clientProfile.aaespweb + "/aae/login", aae_login.ToString(), clientProfile);

                msg += aae_login.ToString2() + Environment.NewLine;
                msg += str.ToString() + Environment.NewLine;


                if (str == "")
                {
                    msg += "responseXML is NULL, Fail" + Environment.NewLine;
                    return msg;
                }



                result_xml.LoadXml(str);

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        msg += "cusid : " + result_xml.DocumentElement.SelectSingleNode("cusid").InnerText + Environment.NewLine;
                        clientProfile.cusid = result_xml.DocumentElement.SelectSingleNode("cusid").InnerText;
                        msg += "userticket : " + result_xml.DocumentElement.SelectSingleNode("userticket").InnerText + Environment.NewLine;
                        clientProfile.userticket = result_xml.DocumentElement.SelectSingleNode("userticket").InnerText;
                        msg += "deviceticket : " + result_xml.DocumentElement.SelectSingleNode("deviceticket").InnerText + Environment.NewLine;
                        clientProfile.deviceticket = result_xml.DocumentElement.SelectSingleNode("deviceticket").InnerText;
                        msg += "deviceid : " + result_xml.DocumentElement.SelectSingleNode("deviceid").InnerText + Environment.NewLine;

                        clientProfile.NewGetdeviceid = result_xml.DocumentElement.SelectSingleNode("deviceid").InnerText;

                        // Saving the server-assigned id under "gdid" keeps it available beyond
                        // this profile object.
                        RegistryKeys.SetRegistryKey("gdid", clientProfile.NewGetdeviceid);

                        clientProfile.deviceticketexpiretime = result_xml.DocumentElement.SelectSingleNode("deviceticketexpiretime").InnerText;



                        //relayinfo
                        clientProfile.AAE_relayinfo.Clear();
                        // Each list is cleared and refilled from all matching elements anywhere in
                        // the reply. If the reply omits them, the list ends up empty rather than
                        // keeping old entries.
                        foreach (XmlNode result in result_xml.SelectNodes("//relayinfo"))
                        {
                            clientProfile.AAE_relayinfo.Add(result.InnerText);
                            msg += "relayinfo : " + result.InnerText + Environment.NewLine;
                        }
                        //stuninfo
                        clientProfile.AAE_stuninfo.Clear();
                        foreach (XmlNode result in result_xml.SelectNodes("//stuninfo"))
                        {
                            clientProfile.AAE_stuninfo.Add(result.InnerText);
                            msg += "stuninfo : " + result.InnerText + Environment.NewLine;

                        }

                        //turninfo
                        clientProfile.AAE_turninfo.Clear();
                        foreach (XmlNode result in result_xml.SelectNodes("//turninfo"))
                        {
                            clientProfile.AAE_turninfo.Add(result.InnerText);
                            msg += "turninfo : " + result.InnerText + Environment.NewLine;

                        }
                    }
                    else
                    {

                        msg += "login Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                }
                else
                {
                    clientProfile.errStateCode = "-1";
                    msg += "login Fail";
                }

                if (!clientProfile.isloginfinish)
                {
                    ts = DateTime.Now - tStart;
                    clientProfile.sendQ.Add("login" + "," + result_xml.DocumentElement.SelectSingleNode("status").InnerText + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString());
                    clientProfile.logintotaltime = clientProfile.logintotaltime + (int)ts.TotalMilliseconds; 
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                if (!clientProfile.isloginfinish)
                {
                    ts = DateTime.Now - tStart;
                    clientProfile.sendQ.Add("login" + "," + "-1" + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString());
                    clientProfile.logintotaltime = clientProfile.logintotaltime + (int)ts.TotalMilliseconds; 
                }
                clientProfile.errStateCode = "-1";
                msg += "Fail " + ex.ToString() + Environment.NewLine;
                return msg;
            }
        }
        /// <summary>
        /// Logs in the client to the AAE server, with the same saved-address logic as Serverlogin.
        /// The device id is saved under a key chosen by isToolsid. On status "0" it stores cusid,
        /// userticket, deviceticket, the client device id (also saved under "cgdid") and the relay,
        /// STUN and TURN lists. It does not store deviceticketexpiretime. Its duration is added to
        /// logintotaltime.
        /// </summary>
        public string login(Data.ClientProfile clientProfile)
        {
            DateTime tStart = DateTime.Now;
            TimeSpan ts;
            string msg = "";
            string str = "";

            try
            {


                XmlDocument result_xml = new XmlDocument();
                List<string> nics = NIC.GETNIC();

                if (String.IsNullOrEmpty(RegistryKeys.GetRegistryKey("nci"))) {
                if (nics.Count < 1)
                {
                    msg += "no NetworkInterface" + Environment.NewLine;
                    return msg;
                }

                clientProfile.HCMAC = nics[0];
                    msg += "HCMAC ====== " + clientProfile.HCMAC + Environment.NewLine;
                    RegistryKeys.SetRegistryKey("nci", clientProfile.HCMAC);
                }
                else {
                    clientProfile.HCMAC = RegistryKeys.GetRegistryKey("nci" );
                }


                string _MD5Name ;
                // Traced: with isToolsid true and nothing saved under "xnsdid", NewSetdeviceid is
                // saved there and sent. A later run reads it back from "xnsdid". With isToolsid
                // false the same steps use "cnsdid" instead, so the two modes keep separate ids.
                if (clientProfile.isToolsid)
                {
                    if (String.IsNullOrEmpty(RegistryKeys.GetRegistryKey("xnsdid"))) { 
                        RegistryKeys.SetRegistryKey("xnsdid", clientProfile.NewSetdeviceid);
                        msg += "SetDeviceID ====== " + clientProfile.NewSetdeviceid + Environment.NewLine;
                        _MD5Name = clientProfile.NewSetdeviceid;
                    }
                    else
                    {
                        _MD5Name = RegistryKeys.GetRegistryKey("xnsdid");
                        msg += "SetDeviceID ====== " + _MD5Name + Environment.NewLine;
                    }
                    // Only the isToolsid branch copies the chosen id to the profile's xnsdid
                    // field.
                    clientProfile.xnsdid = _MD5Name;
                }
                else
                {
                    if (String.IsNullOrEmpty(RegistryKeys.GetRegistryKey("cnsdid")))
                    {
                        RegistryKeys.SetRegistryKey("cnsdid", clientProfile.NewSetdeviceid);
                        msg += "SetDeviceID ====== " + clientProfile.NewSetdeviceid + Environment.NewLine;
                        _MD5Name = clientProfile.NewSetdeviceid;
                    }
                    else
                    {
                        _MD5Name = RegistryKeys.GetRegistryKey("cnsdid");
                        msg += "SetDeviceID ====== " + _MD5Name + Environment.NewLine;
                    }
                     
                }

                Request.Login aae_login = new Request.Login(
                                                            clientProfile.asusid.Trim(),
                                                            clientProfile.password,
                                                             _MD5Name,
                                                             clientProfile.devicename
                                                          );

                msg += "[ Login ]" + Environment.NewLine;
                // MD5MAC and MD5MAC2 are written to the log only. The login request itself is
                // built from asusid, password, the saved device id and devicename.
                msg += "MD5MAC : " + clientProfile.MD5MAC + Environment.NewLine;
                msg += "MD5MAC2 : " + clientProfile.MD5MAC2 + Environment.NewLine;
                str = postData(clientProfile.aaespweb + "/aae/login", aae_login.ToString(), clientProfile);

                if (str == "")
                {
                    msg += "responseXML is NULL ,  Fail" + Environment.NewLine;
                    return msg;
                }



                result_xml.LoadXml(str);

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        msg += "cusid : " + result_xml.DocumentElement.SelectSingleNode("cusid").InnerText + Environment.NewLine;
                        clientProfile.cusid = result_xml.DocumentElement.SelectSingleNode("cusid").InnerText;
                        msg += "userticket : " + result_xml.DocumentElement.SelectSingleNode("userticket").InnerText + Environment.NewLine;
                        clientProfile.userticket = result_xml.DocumentElement.SelectSingleNode("userticket").InnerText;
                        msg += "deviceticket : " + result_xml.DocumentElement.SelectSingleNode("deviceticket").InnerText + Environment.NewLine;
                        clientProfile.deviceticket = result_xml.DocumentElement.SelectSingleNode("deviceticket").InnerText;
                        clientProfile.NewGetdeviceidClient = result_xml.DocumentElement.SelectSingleNode("deviceid").InnerText;
                        // Saved under "cgdid", separate from the host's "gdid", so a host login
                        // and a client login on one machine do not overwrite each other's id.
                        RegistryKeys.SetRegistryKey("cgdid", clientProfile.NewGetdeviceidClient);

                        //relayinfo
                        clientProfile.AAE_relayinfo.Clear();
                        foreach (XmlNode result in result_xml.SelectNodes("//relayinfo"))
                        {
                            clientProfile.AAE_relayinfo.Add(result.InnerText);
                            msg += "relayinfo : " + result.InnerText + Environment.NewLine;
                        }
                        //stuninfo
                        clientProfile.AAE_stuninfo.Clear();
                        foreach (XmlNode result in result_xml.SelectNodes("//stuninfo"))
                        {
                            clientProfile.AAE_stuninfo.Add(result.InnerText);
                            msg += "stuninfo : " + result.InnerText + Environment.NewLine;

                        }

                        //turninfo
                        clientProfile.AAE_turninfo.Clear();
                        foreach (XmlNode result in result_xml.SelectNodes("//turninfo"))
                        {
                            clientProfile.AAE_turninfo.Add(result.InnerText);
                            msg += "turninfo : " + result.InnerText + Environment.NewLine;

                        }
                    }
                    else
                    {

                        msg += "login Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                }
                else
                {
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    clientProfile.errStateCode = "-1";
                }

                if (!clientProfile.isloginfinish)
                {
                    
                    ts = DateTime.Now - tStart;
                    clientProfile.sendQ.Add("login" + "," + result_xml.DocumentElement.SelectSingleNode("status").InnerText + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString());
                    clientProfile.logintotaltime = clientProfile.logintotaltime + (int)ts.TotalMilliseconds; 
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                if (!clientProfile.isloginfinish)
                {
                    ts = DateTime.Now - tStart;
                    clientProfile.sendQ.Add("login" + "," + "-1" + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString());
                    clientProfile.logintotaltime = clientProfile.logintotaltime + (int)ts.TotalMilliseconds; 
                }
                clientProfile.errStateCode = "-1";
                msg += ex.ToString() + Environment.NewLine;
                return msg;
            }
        }
        #region //AAE Server
        //註冊
        public string newregister(Data.ClientProfile clientProfile)
        {
            // Registers a new account with the service portal using the registUser fields. It
            // sends registissemail as "1" when registUserissEmail is true and "0" otherwise, and
            // always sends "0" as the last request argument. Status "999" is named; other non-zero
            // codes are logged with their number.
            string msg = "";
            string str = "";
            try
            {
                XmlDocument result_xml = new XmlDocument();
               
                msg += "[ NewRegister ]" + Environment.NewLine;

                // Traced: registUserissEmail true sends "1", false sends "0". The value is a
                // string because it is passed into the request text as is.
                String registissemail = "0";
                if (clientProfile.registUserissEmail) {
                    registissemail = "1";
                }

                Request.NewRegister aae_login = new Request.NewRegister(
                                                            clientProfile.registUserID,
                                                            clientProfile.registUserPW,
                                                            clientProfile.registUserEmail,
                                                            registissemail,
                                                            clientProfile,
                                                            "0"
                                                          );

                str = postData(clientProfile.serviceportal + "/member/newregister/", aae_login.ToString(), clientProfile);
                msg += aae_login.ToString();
                if (str == "")
                {
                    msg += "responseXML is NULL ,  Fail" + Environment.NewLine;
                    return msg;
                }



                result_xml.LoadXml(str);
                msg += str.ToString() + Environment.NewLine;

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        msg += "Success" + Environment.NewLine;

                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "999")
                    {
                        msg += "General Error ,  Fail" + Environment.NewLine;
                    }

                    else
                    {

                        msg += "NewRegister Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                }
                else
                {
                    clientProfile.errStateCode = "-1";
                    msg += "NewRegister Fail";
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                clientProfile.errStateCode = "-1";
                msg += "Fail " + ex.ToString() + Environment.NewLine;
                return msg;
            }
        }

		//註冊
		public string newregister2(Data.ClientProfile clientProfile ,string ignorehardwaredata)
		{
			// Sends the same registration as newregister, but the caller supplies the last request
			// argument. The XML is AES-encrypted (128-bit block and key) and Base64-encoded, then
			// posted to serviceportalnotssl. The reply must be Base64 of data encrypted with the
			// same key, and it is decrypted to UTF-8 XML before parsing.
			string msg = "";

			string str = "";
			try
			{
                XmlDocument result_xml = new XmlDocument();

				msg += "[ NewRegister ]" + Environment.NewLine;

                String registissemail = "0";
                if (clientProfile.registUserissEmail)
                {
                    registissemail = "1";
                }

				Request.NewRegister aae_login = new Request.NewRegister(
					clientProfile.registUserID,
					clientProfile.registUserPW,
					clientProfile.registUserEmail,
                    registissemail,
                    clientProfile,
					ignorehardwaredata
				);

				msg += aae_login.ToString2() + Environment.NewLine;


                String str2 = "";//https
                SelriNex.Utility.aes m_aes = new SelriNex.Utility.aes();
                // The same key array is passed by reference to both EncryptData and DecryptData,
                // so the server must use the same key for the request and its reply.
                byte[] m_abyKey = Encoding.UTF8.GetBytes("AES_KEY_16_BYTES");
                SelriNex.Utility.aes.nBlock m_Block = SelriNex.Utility.aes.nBlock.B128;
                SelriNex.Utility.aes.nKey m_Key = SelriNex.Utility.aes.nKey.K128;

                byte[] message = Encoding.UTF8.GetBytes(aae_login.ToString());
                // Encryption works on the UTF-8 bytes of the request XML, and the result is
                // Base64-encoded so it can travel as the text body postData expects.
                byte[] code = m_aes.EncryptData(ref message, ref m_abyKey, m_Block, m_Key);
                //並且轉成base64字串
                str2 = Convert.ToBase64String(code);

                // postData receives the Base64 text and sends it as UTF-8. A null or empty reply
                // is caught by the check below, which, unlike the plain variant, also sets "-1".
                str = postData(clientProfile.serviceportalnotssl + "/member/newregister/", str2, clientProfile);


                //准备从base64字串转回去
                if (String.IsNullOrEmpty(str))
                {
                    msg += "responseXML is NULL ,  Fail" + Environment.NewLine;
                    clientProfile.errStateCode = "-1";
                    return msg;
                }


                // A reply that is not valid Base64, such as a plain error page, makes
                // FromBase64String throw FormatException, which the catch reports as "-1".
                byte[] _str = Convert.FromBase64String(str);

                byte[] _code = m_aes.DecryptData(ref _str, ref m_abyKey, m_Block, m_Key);
                // Only after decryption is the reply ordinary XML, so LoadXml and the status
                // handling below match the unencrypted newregister.
                str = Encoding.UTF8.GetString(_code);

                result_xml.LoadXml(str);
                msg += str.ToString() + Environment.NewLine;
                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        msg += "Success" + Environment.NewLine;

                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "999")
                    {
                        msg += "General Error ,  Fail" + Environment.NewLine;
                    }

                    else
                    {

                        msg += "NewRegister Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                }
                else
                {
                    clientProfile.errStateCode = "-1";
                    msg += "NewRegister Fail";
                }
				msg += Environment.NewLine;
				return msg;

			}
			catch (Exception ex)
			{
				clientProfile.errStateCode = "-1";
				msg += "Fail " + ex.ToString() + Environment.NewLine;
				return msg; 
			}
		}
        
        #endregion
        //檢查Email 是否存在

        public string queryexistence(Data.ClientProfile clientProfile)
        {
            // Asks the service portal whether the account inviteeuserid, trimmed, exists. On
            // status "0" errStateCode is not the raw status but a derived code. Traced: existence
            // "1" with asusssostate "1" gives "0"; existence "1" with any other state gives "1";
            // any other existence gives "3". Status "999" stays "999", and other statuses are
            // stored raw.
            string msg = "";
             string str = "";
            try
            {
                XmlDocument result_xml = new XmlDocument();
                msg += "[ QueryExistEnce ]" + Environment.NewLine;
                Request.QueryExistEnce aae_queryexistence = new Request.QueryExistEnce(clientProfile.inviteeuserid.Trim());
                str = postData(clientProfile.serviceportal + "/member/queryexistence/", aae_queryexistence.ToString(), clientProfile);
                if (str == "")
                {
                    msg += "responseXML is NULL ,  Fail" + Environment.NewLine;
                    return msg;
                }



                result_xml.LoadXml(str);

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {

                        // On status "0" the reply must include existence, and asusssostate when
                        // existence is "1". A missing element throws and the catch reports "-1".
                        if (result_xml.DocumentElement.SelectSingleNode("existence").InnerText == "1")
                        {
                            if (result_xml.DocumentElement.SelectSingleNode("asusssostate").InnerText == "1")
                            {
                                msg += "Success" + Environment.NewLine;
                                clientProfile.errStateCode = "0";
                            }
                            else
                            {
                                msg += "Fail , 輸入帳號在ASUS未註冊" + Environment.NewLine;
                                clientProfile.errStateCode = "1";
                            }
                        }
                        else
                        {
                            clientProfile.errStateCode = "3";
                            msg += "Fail , 不存在帳號" + Environment.NewLine;
                        }
                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "999")
                    {
                        clientProfile.errStateCode = "999";
                        msg += "General Error ,  Fail" + Environment.NewLine;
                    }

                    else
                    {
                        clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                        msg += "QueryExistEnce Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                }
                else
                {
                    clientProfile.errStateCode = "-1";
                    msg += "QueryExistEnce Fail";
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                clientProfile.errStateCode = "-1";
                msg += ex.ToString() + Environment.NewLine;
                return msg;
            }
        }
        #endregion //AAE Server
        #endregion //New WAN DDNS Init
        #region  LAN WakeUP Init
        /// <summary>
        /// Asks the AAE server to wake the host, sending cusid, the client id NewGetdeviceidClient,
        /// deviceticket and the host id NewGetdeviceidHost. login and listattachablearea must both
        /// have run first. Its duration is added to logintotaltime.
        /// </summary>
        public string wakeupdevice(Data.ClientProfile clientProfile)
        {
            DateTime tStart = DateTime.Now;
            TimeSpan ts;

            string msg = "";
            string str = "";
            try
            {


                XmlDocument result_xml = new XmlDocument();



                msg += "[ WakeUpDevice ]" + Environment.NewLine;
                Request.WakeUpDevice aae_wakeupdevice = new Request.WakeUpDevice(

                                                            clientProfile.cusid,
                                                            clientProfile.NewGetdeviceidClient,
                                                            clientProfile.deviceticket,
                                                             clientProfile.NewGetdeviceidHost
                                                            );


                str = postData(clientProfile.aaespweb + "/aae/wakeupdevice", aae_wakeupdevice.ToString(), clientProfile);
                if (str == "")
                {
                    msg += "responseXML is NULL ,  Fail" + Environment.NewLine;
                    return msg;
                }

                result_xml.LoadXml(str);

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        msg += "WakeUpDevice Success" + Environment.NewLine;
                    }
                    else
                    {

                        // A failed reply must carry errordesc. If it does not, the read throws
                        // before errStateCode is assigned from this reply, and the catch sets "-1"
                        // instead of the server's code.
                        msg += "WakeUpDevice Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText + Environment.NewLine;
                        msg += "errordesc =" + result_xml.DocumentElement.SelectSingleNode("errordesc").InnerText + Environment.NewLine;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                }
                else
                {
                    clientProfile.errStateCode = "-1";
                    msg += "WakeUpDevice Fail";
                }

                if (!clientProfile.isloginfinish)
                {
                    ts = DateTime.Now - tStart;
                    // The row's status column is the reply's raw status, such as
                    // "WakeUpDevice,0,<time>,<ms>" on success.
                    clientProfile.sendQ.Add("WakeUpDevice" + "," + result_xml.DocumentElement.SelectSingleNode("status").InnerText + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString());
                    clientProfile.logintotaltime = clientProfile.logintotaltime + (int)ts.TotalMilliseconds; 
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                clientProfile.errStateCode = "-1";

                msg += ex.ToString() + Environment.NewLine;
                if (!clientProfile.isloginfinish)
                {
                    ts = DateTime.Now - tStart;

                    clientProfile.sendQ.Add("WakeUpDevice" + "," + "-1" + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString());
                    clientProfile.logintotaltime = clientProfile.logintotaltime + (int)ts.TotalMilliseconds; 
                }
                return msg;
            }
        }
        /// <summary>
        /// Posts to the same wake endpoint, but the four ids come from the arguments instead of the
        /// profile. They are passed to WakeUpDevice in the positions wakeupdevice fills with cusid,
        /// client id, ticket and host id. No timing row is queued, and logintotaltime is left
        /// unchanged.
        /// </summary>
        public string wakeupdevice2(Data.ClientProfile clientProfile, String cusid, String MD5MAC2, String deviceticket, String deviceidMD5)
        {


            string msg = "";
            string str = "";
            try
            {

                XmlDocument result_xml = new XmlDocument();


                msg += "[ WakeUpDevice ]" + Environment.NewLine;
                Request.WakeUpDevice aae_wakeupdevice = new Request.WakeUpDevice(

                                                           cusid,
                                                           MD5MAC2,
                                                           deviceticket,
                                                            deviceidMD5
                                                           );
                str = postData(clientProfile.aaespweb + "/aae/wakeupdevice", aae_wakeupdevice.ToString(), clientProfile);
                if (str == "")
                {
                    msg += "responseXML is NULL,  Fail" + Environment.NewLine;
                    return msg;
                }

                result_xml.LoadXml(str);

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        msg += "WakeUpDevice Success" + Environment.NewLine;
                    }
                    else
                    {

                        msg += "WakeUpDevice Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText + Environment.NewLine;
                        msg += "errordesc =" + result_xml.DocumentElement.SelectSingleNode("errordesc").InnerText + Environment.NewLine;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                }
                else
                {
                    clientProfile.errStateCode = "-1";
                    msg += "WakeUpDevice Fail";
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                clientProfile.errStateCode = "-1";
                msg += ex.ToString() + Environment.NewLine;
                return msg;
            }
        }
        #endregion //LAN WakeUP Init
        #region OLD
        /// <summary>
        /// Lists every device profile on the account, sending cusid, userticket and deviceticket. A
        /// node whose deviceid equals NewGetdeviceid or NewGetdeviceidHost counts as the host and
        /// updates isHostExist, devicestatus, isHostStatus and devicedesctype. All other nodes are
        /// counted as clients. Host details are collected separately and appended after the client
        /// details in the returned log.
        /// </summary>
        public string listprofile(Data.ClientProfile clientProfile)
        {
            DateTime tStart = DateTime.Now;
            // Reset before the request, so any early return or failure leaves isHostExist false
            // until a host node is actually seen.
            clientProfile.isHostExist = false;
            TimeSpan ts;

            string msg = "";
            string key = "";
            string str = "";


            Int32 clientTotal = 0;
            // Holds the host's devicestatus for the timing row. If no host node is found it stays
            // "0", so the row then reports "0".
            string devicestatus = "0";

            try
            {

                XmlDocument result_xml = new XmlDocument();

                Request.ListProfile aae_listprofile = new Request.ListProfile(
                                                            clientProfile.cusid,
                                                            clientProfile.userticket,
                                                            clientProfile.deviceticket                                                         
                                                         );
                msg += "[ ListProfile ]" + Environment.NewLine;
                str = postData(clientProfile.aaespweb + "/aae/listprofile", aae_listprofile.ToString(), clientProfile);
                msg += aae_listprofile.ToString() + Environment.NewLine;
                msg += str.ToString() + Environment.NewLine;

                if (str == "")
                {
                    msg += "responseXML is NULL, Fail,  Fail" + Environment.NewLine;
                    return msg;
                }


                result_xml.LoadXml(str);
                Boolean IsHost = false;
                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {

                        foreach (XmlNode result in result_xml.SelectNodes("//profile"))
                        {

                            // Both ids are checked, so the host is recognised whether this process
                            // logged in as the host (NewGetdeviceid) or learned the host id from
                            // listattachablearea (NewGetdeviceidHost).
                            if (result.SelectSingleNode("deviceid").InnerText == clientProfile.NewGetdeviceid || result.SelectSingleNode("deviceid").InnerText == clientProfile.NewGetdeviceidHost)
                            {
                                IsHost = true;
                                key += "-- Home Cloud Host --" + Environment.NewLine;
                                key += "devicename : " + result.SelectSingleNode("devicename").InnerText + Environment.NewLine;
                                key += "deviceid : " + result.SelectSingleNode("deviceid").InnerText + Environment.NewLine;
                                key += "deviceip : " + result.SelectSingleNode("deviceip").InnerText + Environment.NewLine;
                                key += "devicestatus : " + result.SelectSingleNode("devicestatus").InnerText + Environment.NewLine;
                                devicestatus = result.SelectSingleNode("devicestatus").InnerText;
                                clientProfile.isHostStatus = result.SelectSingleNode("devicestatus").InnerText;
                                key += "devicenat : " + result.SelectSingleNode("devicenat").InnerText + Environment.NewLine;
                                key += "devicedesc : " + result.SelectSingleNode("devicedesc").InnerText + Environment.NewLine;
                                string desc = result.SelectSingleNode("devicedesc").InnerText;

                                if (!String.IsNullOrEmpty(desc))
                                {
                                    // Traced: a description containing both substrings ends as
                                    // "intel" because that check runs second; "realtek nic" gives
                                    // "realtek"; "other" gives "". Contains is case-sensitive, so
                                    // "Intel" does not match.
                                    clientProfile.devicedesctype = "";
                                    if (desc.Contains("realtek"))
                                    { 
                                        clientProfile.devicedesctype = "realtek";
                                    }
                                    if (desc.Contains("intel"))
                                    {
                                        clientProfile.devicedesctype = "intel";
                                    }
                                }
                                else
                                {
                                    clientProfile.devicedesctype = "";
                                }
                            }
                            else
                            {
                                IsHost = false;
                                msg += "-- Home Cloud Client --" + Environment.NewLine;
                                clientTotal++;
                                msg += "devicename : " + result.SelectSingleNode("devicename").InnerText + Environment.NewLine;
                                msg += "deviceid : " + result.SelectSingleNode("deviceid").InnerText + Environment.NewLine;
                                msg += "devicenat : " + result.SelectSingleNode("devicenat").InnerText + Environment.NewLine;
                                msg += "deviceip : " + result.SelectSingleNode("deviceip").InnerText + Environment.NewLine;
                                msg += "devicestatus : " + result.SelectSingleNode("devicestatus").InnerText + Environment.NewLine;
  
                            }

                            // IsHost is recomputed for every node, so only host nodes write to the
                            // profile. If several nodes match, the last one's status wins.
                            if (IsHost)
                            {
                                clientProfile.isHostExist = true;
                                clientProfile.devicestatus = result.SelectSingleNode("devicestatus").InnerText;
                                clientProfile.isHostStatus = result.SelectSingleNode("devicestatus").InnerText;
                            }

                            msg += Environment.NewLine;
                        }
                    }
                    else
                    {

                        msg += "listprofile Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                }
                else
                {
                    clientProfile.errStateCode = "-1";
                    msg += "listprofile Fail";
                }

                if (!clientProfile.isloginfinish)
                {
                    ts = DateTime.Now - tStart;
                    // On status "0" the row carries the host's devicestatus. Otherwise it carries
                    // a minus sign followed by the status, so server status "1" becomes "-1", the
                    // same value the exception path writes.
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        clientProfile.sendQ.Add("listprofile" + ","  + devicestatus + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString());
                        // clientProfile.devicestatus changes only when a host node was found, so
                        // with no host this compares a value left by an earlier call.
                        if (clientProfile.devicestatus != "2")
                        { 
                            msg += "listprofile Statusnot2"; 
                        }
                    }
                    else
                    {
                        clientProfile.sendQ.Add("listprofile" + ",-" + result_xml.DocumentElement.SelectSingleNode("status").InnerText + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString());
                    }

                    clientProfile.logintotaltime = clientProfile.logintotaltime + (int)ts.TotalMilliseconds; 
                }
                msg += Environment.NewLine;
                msg += key + Environment.NewLine + Environment.NewLine;
                msg += "Client Total : " + clientTotal.ToString() + Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                clientProfile.errStateCode = "-1";
                msg += "Fail " + ex.ToString() + Environment.NewLine;
                if (!clientProfile.isloginfinish)
                {
                    ts = DateTime.Now - tStart;
                    clientProfile.sendQ.Add("listprofile" + "," + "-1" + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + ((int)ts.TotalMilliseconds).ToString());
                    clientProfile.logintotaltime = clientProfile.logintotaltime + (int)ts.TotalMilliseconds; 
                }
                return msg;
            }
        }
        #region // New OLD Upate
        /// <summary>
        /// Invites inviteeuserid into the attachable area attachableareaid, using the trimmed
        /// asusid and MD5Pwd. Status "501" is logged as success just like "0", but errStateCode
        /// keeps the raw "501", so callers have to accept both codes.
        /// </summary>
        public string invitetoattachablearea(Data.ClientProfile clientProfile)
        {
            string msg = "";
            string str = "";
            try
            {


                XmlDocument result_xml = new XmlDocument();



                msg += "[ InviteToAttachableArea ]" + Environment.NewLine;
                Request.InviteToAttachableArea aae_AttachableArea = new Request.InviteToAttachableArea(

                                                                        clientProfile.asusid.Trim(),
                                                                        clientProfile.MD5Pwd,
                                                                        clientProfile.attachableareaid,
                                                                        clientProfile.inviteeuserid
                                                                     );
                str = postData(clientProfile.serviceportal + "/member/invitetoattachablearea/", aae_AttachableArea.ToString(), clientProfile);
                msg += aae_AttachableArea.ToString2() + Environment.NewLine;
                if (str == "")
                {
                    msg += "responseXML is NULL,  Fail" + Environment.NewLine;
                    return msg;
                }

                result_xml.LoadXml(str);

                if (result_xml != null)
                {
                    if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "0")
                    {
                        msg += "Success" + Environment.NewLine;

                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "2")
                    {
                        msg += "Authentication Fail" + Environment.NewLine;

                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "5")
                    {
                        msg += "Authorization Fail" + Environment.NewLine;

                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "255")
                    {
                        msg += "The input is illegal" + Environment.NewLine;

                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "249")
                    {
                        msg += "The account is not existed" + Environment.NewLine;

                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "260")
                    {
                        msg += "The attachable area ID is not existed" + Environment.NewLine;

                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "501")
                    {
                        msg += "Success" + Environment.NewLine;

                    }
                    else if (result_xml.DocumentElement.SelectSingleNode("status").InnerText == "999")
                    {
                        msg += "General Error" + Environment.NewLine;

                    }
                    else
                    {

                        msg += "InviteToAttachableArea Fail , status =" + result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                    }
                    clientProfile.errStateCode = result_xml.DocumentElement.SelectSingleNode("status").InnerText;
                }
                else
                {
                    clientProfile.errStateCode = "-1";
                    msg += "InviteToAttachableArea Fail";
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                clientProfile.errStateCode = "-1";
                msg += ex.ToString() + Environment.NewLine;
                return msg;
            }
        }
        #endregion // New OLD Upate


        #endregion //OLD

        /// <summary>
        /// Convenience overload: passes "" for n and tu and forwards addmsg.
        /// </summary>
        public string omniutils(Data.ClientProfile clientProfile, String attemptaction, String activitystatus, String activitytime,  String lastCommandTime,Boolean  isServer, String addmsg)
        {
            return omniutils(clientProfile, attemptaction, activitystatus, activitytime, lastCommandTime, isServer, "", "", addmsg);
        }
        /// <summary>
        /// Convenience overload: passes "" for n and tu, and, through the next overload, "" for
        /// addmsg.
        /// </summary>
        public string omniutils(Data.ClientProfile clientProfile, String attemptaction, String activitystatus, String activitytime, String lastCommandTime, Boolean isServer)
        {
            return omniutils(clientProfile, attemptaction, activitystatus, activitytime, lastCommandTime, isServer, "", "");
        }

        /// <summary>
        /// Convenience overload: forwards n and tu and passes "" for addmsg to the full version.
        /// </summary>
        public string omniutils(Data.ClientProfile clientProfile, String attemptaction, String activitystatus, String activitytime,  String lastCommandTime, Boolean isServer, String n,String tu)
        {
            return omniutils(clientProfile, attemptaction, activitystatus,  activitytime,  lastCommandTime, isServer, n,  tu, "");
        }
        /// <summary>
        /// Sends a health report built from the profile and the arguments to omniutilsurl +
        /// "/gatherClientHealthState". For this URL postData sends a "sid" header instead of a
        /// cookie and returns the response headers as text rather than the body. Success is decided
        /// from those headers, and errStateCode is set to "0" or "-1" only.
        /// </summary>
        public string omniutils(Data.ClientProfile clientProfile, String attemptaction, String activitystatus, String activitytime,  String lastCommandTime, Boolean isServer, String n, String tu,String addmsg)
        {
            string msg = "";
            string str = "";
            try
            {



                string response = "";

                msg += "[ Omniutils ]" + Environment.NewLine;
				// Overwritten by the branch below in every case: "2000" when isServer is true and
				// "2001" otherwise.
				String devicetype = "2000";
                if (isServer)
                {
                    devicetype = "2000";
                }
                else {
                    devicetype = "2001";
                }

                Request.Omniutils aae_omniutils = new Request.Omniutils(

                                                            clientProfile,
															attemptaction,
                                                            activitystatus,
                                                            activitytime,
															devicetype,
                                                            lastCommandTime,
                                                            n,
                                                            tu , addmsg
                                                         );

                str = postData(clientProfile.omniutilsurl + "/gatherClientHealthState", aae_omniutils.ToString(), clientProfile);
                msg += aae_omniutils.ToString() + Environment.NewLine;

                if (str == "")
                {
                    msg += "response  is NULL,  Fail" + Environment.NewLine;
                    return msg;
                }
                response = str;


                if (response != null)
                {
                    // A plain case-sensitive substring search of the header text. The reply counts
                    // as successful only if the headers contain exactly "status: 200".
                    if (response.Contains("status: 200"))
                    {
                        msg += "Success" + Environment.NewLine;
                        clientProfile.errStateCode = "0";
                    }
                    else 
                    {

                        msg += "omniutils Fail" + Environment.NewLine;
                        clientProfile.errStateCode = "-1";
                    }
                }
                else
                {
                    clientProfile.errStateCode = "-1";
                    msg += "omniutils Fail";
                }
                msg += Environment.NewLine;
                return msg;

            }
            catch (Exception ex)
            {
                clientProfile.errStateCode = "-1";
                msg += "omniutils Conn Fail" + Environment.NewLine;
                msg += ex.ToString() + Environment.NewLine;

                return msg;
            }
        }

        #region SSL
        /// <summary>
        /// Has the signature of a certificate validation callback and returns true whatever
        /// certificate, chain or policy errors it is given.
        /// </summary>
        public static bool AcceptAllCertifications(object sender,
                            System.Security.Cryptography.X509Certificates.X509Certificate certification,
                            System.Security.Cryptography.X509Certificates.X509Chain chain,
                            SslPolicyErrors sslPolicyErrors)
        {
            return true;
        }
        public static bool ValidateServerCertificate(object sender,
                               System.Security.Cryptography.X509Certificates.X509Certificate certificate,
                               System.Security.Cryptography.X509Certificates.X509Chain chain,
                               SslPolicyErrors sslPolicyErrors)
        {
            if (!String.IsNullOrEmpty(srUrl))
            {
                if ( srUrl.Contains("127.0.0.1") ||  srUrl.Contains("localhost"))
                {
                    return true;
                }
                if ( srUrl.Contains("obtaintoken"))
                {
                    return true;
                }
            }
            if (sslPolicyErrors == SslPolicyErrors.None)
            {
                return true;
            }
            else
                return false;
        }
        #endregion SSL
        /// <summary>
        /// Sends dataStr as a UTF-8 POST body to rUrl with headers taken from the profile and
        /// returns the response body as a string. The omniutils URL gets its headers instead. Every
        /// failure returns null and leaves the exception text in clientProfile.posterror; an empty
        /// body returns "".
        /// </summary>
        private static string postData(string rUrl, string dataStr,Data.ClientProfile clientProfile)
		{
			string returnResult = "";
			try
			{
                

                
				ServicePointManager.ServerCertificateValidationCallback += ValidateServerCertificate;
                // Must be set before the request starts, because the certificate callback runs
                // during the handshake and reads this static field to decide.
                srUrl = rUrl;
				WebRequest req = WebRequest.Create(rUrl);
				req.Method = "POST";
                req.Headers.Add("Authorization", clientProfile.authorization);

                // Headers are chosen by substring match, and the AAE check comes first: a URL
                // containing aaespweb gets AAEcookie, one containing omniutilsurl gets sid, and
                // all others get cookie. An empty aaespweb is contained in every URL, so then
                // every request gets AAEcookie.
                if (rUrl.Contains(clientProfile.aaespweb))
                {
                    req.Headers.Add("Cookie", clientProfile.AAEcookie);
                }
                else {
                    if (rUrl.Contains(clientProfile.omniutilsurl))
                    {
                        req.Headers.Add("sid", clientProfile.sid);
                    }
                    else
                    {
                        req.Headers.Add("Cookie", clientProfile.cookie);
                    }
                }
				UTF8Encoding encoding = new UTF8Encoding();
				Stream newStream;
				byte[] data ;
				// A null or all-blank body is not written at all, and the request goes out as a
				// POST with no content. ContentLength is the UTF-8 byte count, so a body with
				// multi-byte characters is longer in bytes than in characters.
				if(dataStr != null && dataStr.Trim().Length > 0)
				{
					data = encoding.GetBytes(dataStr);
					req.ContentLength = data.Length;
					newStream = req.GetRequestStream();
					newStream.Write(data, 0, data.Length);
					newStream.Close();
				}
				else
				{
				}

				WebResponse response = req.GetResponse();
				StreamReader reader = new StreamReader(response.GetResponseStream(), encoding);
				// Reads at most 256 characters per call into a 257-slot buffer and appends only
				// the count actually read. The loop ends when Read returns 0 at the end of the
				// stream.
				char[] readChar = new char[257];
				int bytesRead = reader.Read(readChar, 0, 256);

				while (bytesRead > 0)
				{
					string readString = new string(readChar, 0, bytesRead);
					returnResult += readString;
					bytesRead = reader.Read(readChar, 0, 256);
				}
				response.Close();
				encoding = null;
				reader = null;
				readChar = null;

                // For the health endpoint the body just read is discarded. The header collection's
                // text is returned instead, which is what omniutils searches for its status line.
                if (rUrl.Contains(clientProfile.omniutilsurl)) { 

                returnResult = response.Headers.ToString();
                return returnResult;
                }
                return returnResult;
			}
			catch(Exception e)
			{
                // Keeps the exception text for callers such as obtaintoken, which logs and then
                // clears it. Success does not clear it, so a value can remain from an earlier
                // failure until something resets it.
                clientProfile.posterror = e.ToString();
                return null;
			}
		}

	}
}
