/*
 * Drives a server-side session. After checking the credentials, the constructor runs a fixed
 * sequence of ApiProxy calls on one shared ClientProfile, saves the NAT server configuration,
 * starts the NAT process and then starts a keepalive timer. Every step's returned text is appended
 * to responseMessage. After construction, each timer tick sends a keepalive through ApiProxy and
 * passes its result to the subscribers of keepaliveMsg.
 */
using System;
using SelriNex.Data;
using SelriNex.API;
using SelriNex.Utility;

namespace SelriNex
{
    public class HomeCloudServerAPI
    {

        public delegate void keepaliveMessage(string message);
        public event keepaliveMessage keepaliveMsg;

        System.Timers.Timer keepaliveTimer = new System.Timers.Timer(1000);

        public ClientProfile clientProfile = new ClientProfile();
        public string responseMessage = "";
        public string asusnatPort = "";
        public ApiProxy apiproxy = new ApiProxy();
        /// <summary>
        /// Quoting the path keeps it one argument even when the local application data folder
        /// contains spaces.
        /// </summary>
        public string arguments = @"--config-file=""" + Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\asushomecloud\natnl\UAS.cfg""";
        public bool isFirstTimeInit = false;

        /// <summary>
        /// If validation fails, only the error text is recorded, and no request, NAT process or
        /// timer is started.
        /// </summary>
        public HomeCloudServerAPI(string asusid, string password, string HomeServerName)
        {
            if (validate(asusid, password) == true)
            {
                clientProfile.asusid = asusid;
                clientProfile.password = password;
                clientProfile.HomeServerName = HomeServerName;

                WriteResponseMessage(apiproxy.getservicearea(clientProfile));

                if(isFirstTimeInit == true)
                {
                    WriteResponseMessage(apiproxy.initattachablearea(clientProfile));
                }

                WriteResponseMessage(apiproxy.listattachablearea(clientProfile));
                WriteResponseMessage(apiproxy.Serverlogin(clientProfile));
                WriteResponseMessage(apiproxy.listprofile(clientProfile));

                // The NAT config is saved before the process starts, and asusnatPort is read from
                // clientProfile only after both steps, then sent with updateprofile.
                asusnatnl.SaveServerConfig(clientProfile.asusnatnlServerConfig);
                asusnatnl.runNatServer(arguments, false);

                asusnatPort = clientProfile.asusnatnlPorts;
                WriteResponseMessage(apiproxy.updateprofile(clientProfile));
                WriteResponseMessage(keepalive(clientProfile));
            }
        }

        /// <summary>
        /// Each call subscribes keepaliveEvent again, so this is meant to run once per instance.
        /// The interval is keepaliveSecond times 1000; for example, 30 seconds gives 30000 ms.
        /// </summary>
        public string keepalive(ClientProfile clientProfile)
        {
            keepaliveTimer.Elapsed += new System.Timers.ElapsedEventHandler(keepaliveEvent);
            keepaliveTimer.Interval = 1000 * clientProfile.keepaliveSecond;
            keepaliveTimer.Enabled = true;
            keepaliveTimer.Start();
            return "[ keepalive ]" + Environment.NewLine;
        }

        /// <summary>
        /// The timer raises this on a thread-pool thread. keepaliveMsg is invoked without a null
        /// check, so a handler must be attached before the first interval ends.
        /// </summary>
        public void keepaliveEvent(Object source, System.Timers.ElapsedEventArgs e)
        {
            keepaliveMsg(apiproxy.keepalive(clientProfile));
        }

        public void WriteResponseMessage(string Message)
        {
            responseMessage += Message + Environment.NewLine;
        }

        bool validate(string asusid, string password)
        {

            // Fails when either value is null or empty; for example, asusid "a" with password ""
            // returns false.
            if ((string.IsNullOrEmpty(asusid) && string.IsNullOrEmpty(password)) || (string.IsNullOrEmpty(asusid)) || (string.IsNullOrEmpty(password)))
            {
                WriteResponseMessage("asusid or password IsNullOrEmpty");
                return false;
            }
            return true;
        }
    }
}
