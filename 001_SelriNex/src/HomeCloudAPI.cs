/*
 * Connects a client to a remote home device in two stages. First, a chain of web calls made
 * through apiproxy fills one shared ClientProfile: attachable area, service area, login, profile
 * listing and an optional wake-up. Then the natsdkclient wrapper is configured, initialized and
 * asked to make a tunnel call. Progress is held as a text label in natState plus a numeric
 * ConnectState. Callers poll reConnect, which reads the label to choose the next step to run or
 * retry, and returns a status code. Library events reach natnalclientStateChange, and power events
 * reach PowerStateChange; both move the label, restart the library or queue background reports and
 * log uploads.
 */
using System;
using System.IO;
using SelriNex.API;
using SelriNex.Utility;
using Microsoft.Win32;
using System.IO.Ports;
using SelriNex.Data;
using System.Security.Cryptography;
using AwsSenLogBackDll;
using System.Windows.Forms;
using System.Threading;

namespace SelriNex
{
    /// <summary>
    /// Each constructor runs the whole login chain before it returns, so creating an instance
    /// blocks on every web call and on do_wow's waits. After that, the instance is driven by
    /// repeated reConnect calls and by the two event handlers.
    /// </summary>
    public class HomeCloudAPI
    {
        /// <summary>
        /// Passed to SendLog after each make-call success or failure event; when false, SendLog
        /// skips the whole upload and returns true.
        /// </summary>
        public bool IsSendLog = true;

        /// <summary>
        /// Wake-up flag captured by run and reused later by reConnect's retry chains and the resume
        /// handler, so every later do_wow call follows the choice made at construction.
        /// </summary>
        private bool iswowv;

        /// <summary>
        /// Result of the most recent log upload; SendLog writes its Status, RequestToken_return and
        /// each ErrorList entry to the log, and each upload overwrites it.
        /// </summary>
        public AwsSenLogBackDll.AwsSenLogBack.SendLogBack_Return sr;

        /// <summary>
        /// Start of the current timing window. It is reset before each natinit call, and handlers
        /// compute time = now - start to report elapsed milliseconds. Example: init requested at
        /// 10:00:00.000 and INIT_OK at 10:00:02.500 reports "2500".
        /// </summary>
        private DateTime start = DateTime.Now;
        /// <summary>
        /// Shared elapsed-time value. The queued report delegates read this field when they run,
        /// not when they are queued, so an event that reassigns it before a retry changes the
        /// number that retry sends.
        /// </summary>
        private TimeSpan time;

        /// <summary>
        /// The one profile object that every apiproxy call reads and fills (errStateCode,
        /// devicestatus, config and port strings); run also hands this same instance to nfc.cp, so
        /// the wrapper and this class see the same values.
        /// </summary>
        public ClientProfile clientProfile = new ClientProfile();

        /// <summary>
        /// Grows by one line for each non-empty message passed to WriteResponseMessage; nothing in
        /// this class clears it.
        /// </summary>
        public string responseMessage = "";

        /// <summary>
        /// Copy of clientProfile.asusnatnlPorts taken when reConnect configures the library; it is
        /// split on ';' into entries, and each entry is split on ','.
        /// </summary>
        public string asusnatPort = "";

        /// <summary>
        /// Wrapper for the tunnel library. run subscribes natnalclientStateChange to its events,
        /// and the resume handler rebuilds it when it is null.
        /// </summary>
        private natsdkclient nfc = new natsdkclient();

        public ApiProxy apiproxy = new ApiProxy();

        /// <summary>
        /// Builds a --config-file option whose quoted path points to UAC.cfg under the user's local
        /// application data folder.
        /// </summary>
        public string arguments = "--config-file=\"" + Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\asushomecloud\\natnl\\UAC.cfg\"";

        /// <summary>
        /// Default window flag that the shortest constructor passes to run.
        /// </summary>
        public bool CreateNoWindow = true;

        /// <summary>
        /// Main state key. reConnect compares it to exact literal strings such as "make call OK" or
        /// "wow fail", so a label written with different text anywhere in this class stops matching
        /// its branch.
        /// </summary>
        public string natState = "";

        /// <summary>
        /// The file name takes the static logname timestamp, which is set once when the type
        /// initializes, so all instances in a process write to the same timestamped file unless a
        /// constructor replaces this Log.
        /// </summary>
        public Log log = new Log("HomeBox_Client" + logname + ".log");

        /// <summary>
        /// Numeric status that reConnect returns: 1 tunnel call up, 2 offline, 3 credential error
        /// from area listing, 4 nat limit, 5 no host, 0 anything in progress or retrying. run
        /// writes -1, and the next reConnect turns it back to 0.
        /// </summary>
        public int ConnectState = 0;

        /// <summary>
        /// Set by reset; reConnect clears it together with natState once IsInit is false.
        /// </summary>
        public bool isreset = false;

        private PowerStates ps = new PowerStates();

        /// <summary>
        /// True from an "Entering Suspend" event until resume handling finishes; while true,
        /// PowerStateChange does not re-arm on another suspend event.
        /// </summary>
        private bool isSuspend = false;

        /// <summary>
        /// Becomes true when checkLoginfinish starts, so SendLoginfinish stops sending the queued
        /// records and the two do not both flush the same login result.
        /// </summary>
        public bool iddologinlog = false;

        /// <summary>
        /// Records the last failing step: 2 area listing, 3 service area, 4 login, 5 profile, 6
        /// wake-up, 7 library init failed, 8 make call failed, 9 token. It is sent as the code of
        /// the "Login Finish" record.
        /// </summary>
        private int loginErrorCode = 0;

        /// <summary>
        /// True while a library init or deinit that reConnect or the resume handler requested is
        /// still pending. INIT_OK, INIT_FAILED and MAKECALL_OK clear it. While it is true,
        /// reConnect returns 0 before reaching any action branch.
        /// </summary>
        private bool IsInit = false;

        public HomeCloudAPI(string asusid, string password,string sid, string progkey)
        {
            // Uses the CreateNoWindow field default and no wake-up. run's boolean result is
            // discarded, so callers learn the outcome only from natState, ConnectState and
            // responseMessage.
            run(asusid, password, CreateNoWindow, false, sid, progkey);
        }

        public HomeCloudAPI(string asusid, string password, bool isCreateNoWindow,string sid, string progkey)
        {
            // Same as the shortest constructor, but with the window flag given by the caller.
            run(asusid, password, isCreateNoWindow, false, sid, progkey);
        }

        public HomeCloudAPI(string asusid, string password, bool isCreateNoWindow, bool isWow,string sid, string progkey)
        {
            // Adds the wake-up flag, which run stores in iswowv for all later retries.
            run(asusid, password, isCreateNoWindow, isWow, sid,progkey);
        }

        public HomeCloudAPI(string asusid, string password, bool isCreateNoWindow, bool isWow, string sid, string progkey,string ClientVersion)
        {
            // Routes through the run overload that first stores ClientVersion on the profile and
            // then runs the chain.
            run(asusid, password, isCreateNoWindow, isWow, sid, progkey,ClientVersion);
        }

        public HomeCloudAPI(string asusid, string password, bool isCreateNoWindow, bool isWow, string sid, string progkey, bool isToolsid,string ClientVersion)
        {
            // ClientVersion and isToolsid are stored before run, so the web calls in the chain can
            // already read them from the profile.
            clientProfile.ClientVersion = ClientVersion;
            clientProfile.isToolsid = isToolsid;
            if (isToolsid)
            {
                // When the registry values cnsdid and xnsdid are equal, xnsdid is blanked before
                // the chain starts; a missing pair compares by whatever GetRegistryKey returns for
                // both.
                if (RegistryKeys.GetRegistryKey("cnsdid") == RegistryKeys.GetRegistryKey("xnsdid"))
                {
                    RegistryKeys.SetRegistryKey("xnsdid", "");
                }
                // Replaces the Log the field initializer created, so every later entry from this
                // instance goes to the tool-named file with the same logname timestamp.
                log = new Log("TestTool client" + logname + ".log");
            }
            run(asusid, password, isCreateNoWindow, isWow, sid, progkey);
        }

        public HomeCloudAPI(string asusid, string password, bool isCreateNoWindow, bool isWow, string sid, string progkey, bool isToolsid)
        {
            // Same registry handling as the tool constructor above it, but it keeps the default
            // log file and does not set ClientVersion.
            clientProfile.isToolsid = isToolsid;
            if (isToolsid)
            {
                if (RegistryKeys.GetRegistryKey("cnsdid") == RegistryKeys.GetRegistryKey("xnsdid"))
                {
                    RegistryKeys.SetRegistryKey("xnsdid", "");
                }
            }
            run(asusid, password, isCreateNoWindow, isWow, sid, progkey);
        }

        /// <summary>
        /// 1.listattachablearea
        /// </summary>
        /// <returns></returns>
        public bool do_listattachablearea()
        {
            // First step of the chain. apiproxy returns text and fills clientProfile.errStateCode,
            // and a "Fail" substring anywhere in that text counts as failure.
            string ress = "";
            ress = apiproxy.listattachablearea(clientProfile);
            WriteResponseMessage(ress);
            if (ress.Contains("Fail"))
            {
                // errStateCode "2" sets the label "ac or pw error", which reConnect maps to
                // ConnectState 3 and returns at once without retrying. Every other failure sets
                // "listattachablearea fail", which reConnect answers by rerunning the chain from
                // this step.
                if (clientProfile.errStateCode == "2")
                {
                    natState = "ac or pw error";
                    log.WriteLogCSV("listattachablearea", clientProfile.errStateCode);
                    loginErrorCode = 2;
                    return false;
                }
                natState = "listattachablearea fail";
                log.WriteLogCSV("listattachablearea",clientProfile.errStateCode);
                loginErrorCode = 2;
                return false;
            }

            // This success label makes a later reConnect resume at getservicearea instead of
            // repeating this call.
            natState = "listattachablearea OK";
            log.WriteLogCSV("listattachablearea", "0");
            return true;
        }

        /// <summary>
        /// 2.getservicearea
        /// </summary>
        /// <returns></returns>
        public bool do_getservicearea()
        {

            string ress = "";
            // Second step. Failure sets the label "getservicearea fail", and reConnect retries
            // from this step; success makes reConnect continue at login. The failure code is 3.
            ress = apiproxy.getservicearea(clientProfile);
            WriteResponseMessage(ress);
            if (ress.Contains("Fail"))
            {
                log.WriteLogCSV("getservicearea", clientProfile.errStateCode);
                natState = "getservicearea fail";
                loginErrorCode = 3;
                return false;
            }

            log.WriteLogCSV("getservicearea", "0");
            natState = "getservicearea OK";
            return true;
        }

        /// <summary>
        /// 3.login
        /// </summary>
        /// <returns></returns>
        public bool do_login()
        {
            string ress = "";
            // Third step, with the same "Fail" test. "login fail" or "getservicearea OK" makes
            // reConnect start at do_login; the failure code is 4.
            ress = apiproxy.login(clientProfile);
            WriteResponseMessage(ress);
            if (ress.Contains("Fail"))
            {
                log.WriteLogCSV("login", clientProfile.errStateCode);
                loginErrorCode = 4;
                natState = "login fail";
                return false;
            }

            log.WriteLogCSV("login", "0");
            natState = "login OK";
            return true;
        }

        /// <summary>
        /// 4.listprofile
        /// </summary>
        /// <returns></returns>
        public bool do_listprofile()
        {
            string ress = "";
            // Fills clientProfile.devicestatus, which do_wow, redowakeupdevice and the resume
            // handler read. A "Fail" response gives code 5 and returns false.
            ress = apiproxy.listprofile(clientProfile);
            WriteResponseMessage(ress);
            if (ress.Contains("Fail"))
            {
                log.WriteLogCSV("listprofile", clientProfile.errStateCode);
                loginErrorCode = 5;
                natState = "listprofile fail";
                return false;
            }

            // A "listprofile Statusnot2" response is still accepted when devicestatus is "2" or
            // "4"; it then falls through and replaces the label with "listprofile OK". Example:
            // status "4" returns true with that label, and status "3" returns false with
            // "listprofile fail". loginErrorCode is set to 5 in both cases.
            if (ress.Contains("listprofile Statusnot2"))
            {
                loginErrorCode = 5;
                natState = "listprofile fail";
                if (clientProfile.devicestatus != "2" && clientProfile.devicestatus != "4")
                {
                    return false;
                }
            }

            log.WriteLogCSV("listprofile", "0");
            natState = "listprofile OK";
            return true;
        }

        /// <summary>
        /// 5.wow
        /// </summary>
        /// <returns></returns>
        public bool do_wow(bool isWoW)
        {
            // st is the status that counts as asleep: "4" for the realtek and intel desc types.
            // For any other type st stays "", and the device must report a host or the method
            // stops with "not HostExist", which reConnect maps to 5. Every path returns false, so
            // run and reConnect end their chains here, and the label left in natState picks the
            // next reConnect action.
            string ress = "";
            string st = "";

            if (clientProfile.devicedesctype == "realtek")
            {
                st = "4";
            }
            else if (clientProfile.devicedesctype == "intel")
            {
                st = "4";
            }
            else
            {
                // With a host present, st stays "", so the wake-up checks below compare
                // devicestatus with an empty string.
                if (clientProfile.isHostExist)
                {

                }
                else
                {
                    natState = "not HostExist";
                    return false;
                }
            }

            // The wake request is sent only when wake-up is enabled and the device reports the
            // asleep status. After a request with no "Fail", it waits 15 s and lists the profile
            // again to refresh devicestatus.
            if (isWoW)
            {
                if (clientProfile.devicestatus == st)
                {
                    ress = "";
                    ress = apiproxy.wakeupdevice(clientProfile);
                    WriteResponseMessage(ress);
                    if (ress.Contains("Fail"))
                    {
                        log.WriteLogCSV("wow", clientProfile.errStateCode);
                        log.WriteLogCSV("devicestatus", clientProfile.devicestatus);
                        natState = "wow fail";
                        loginErrorCode = 6;
                        return false;
                    }
                    Thread.Sleep(15000);
                    do_listprofile();
                }
            }
            // If the status still equals st after the refresh, the device did not wake; "wow fail"
            // makes the next reConnect try redowakeupdevice once.
            if (isWoW)
            {
                if (clientProfile.devicestatus == st)
                {
                    log.WriteLogCSV("wow", clientProfile.errStateCode);
                    log.WriteLogCSV("devicestatus", clientProfile.devicestatus);
                    natState = "wow fail";
                    return false;
                }
            }

            // Status "2" is the state the later steps need. The "wow OK" label makes reConnect
            // configure and initialize the tunnel library on its next call.
            if (clientProfile.devicestatus == "2")
            {
                log.WriteLogCSV("wow", clientProfile.errStateCode);
                log.WriteLogCSV("devicestatus", clientProfile.devicestatus);
                natState = "wow OK";
                return false;
            }


            // Any other status is treated as offline. The "offline" label makes reConnect return 2
            // from then on, and a fixed user message goes to responseMessage.
            log.WriteLogCSV("Connection Fail", clientProfile.devicestatus);
            natState = "offline";
            WriteResponseMessage("無法連線");
            return false;
        }

        bool run(string asusid, string password, bool isCreateNoWindow, bool isWoW, string sid, string progkey,string ClientVersion)
        {
            // Stores ClientVersion on the profile first, so it is in place before any web call,
            // then runs the same flow as the six-argument overload.
            clientProfile.ClientVersion = ClientVersion;
            return run(asusid, password, isCreateNoWindow, isWoW, sid, progkey);
        }

        bool run(string asusid, string password, bool isCreateNoWindow, bool isWoW, string sid, string progkey)
        {
            // Passes 7 to the old-log cleanup, then subscribes both event handlers and shares the
            // profile with the wrapper. Every path returns false; callers rely on natState and
            // ConnectState instead.
            FileTool.DeleteOldLog(7);
            ps.PowerStateEvent += new PowerStates.PowerStateHender(PowerStateChange);
            nfc.natnalStateEvent += new natsdkclient.natnalStateHender(natnalclientStateChange);
            // Gives the wrapper the same profile instance, so values the library side sets are
            // visible to updateprofile and reConnect.
            nfc.cp = clientProfile;

            // Empty or null credentials skip the whole chain. natState then stays "", which
            // reConnect treats as starting from the first step, although the profile still holds
            // no credentials.
            if (validate(asusid, password))
            {
                log.WriteLogCSV("start", "0");
                ConnectState = 0;
                iswowv = isWoW;
                clientProfile.asusid = asusid;
                clientProfile.password = password;
                // Stays false until checkLoginfinish obtains a token after a successful make call.
                clientProfile.isloginfinish = false;
                // sid and progkey replace profile values only when non-empty, so a null argument
                // keeps whatever the profile already held.
                if (!string.IsNullOrEmpty(sid))
                {
                    clientProfile.sid = sid;
                }
                if (!string.IsNullOrEmpty(progkey))
                {
                    clientProfile.progkey = progkey;
                }

                // Each step returns false on failure and leaves its label, so reConnect resumes at
                // the matching step on a later poll.
                if (!do_listattachablearea())
                {
                    return false;
                }

                if (!do_getservicearea())
                {
                    return false;
                }

                if (!do_login())
                {
                    return false;
                }

                if (!do_listprofile())
                {
                    return false;
                }

                if (!do_wow(isWoW))
                {
                    return false;
                }

                ConnectState = -1;
            }
            return false;
        }


        public delegate void natnaltypeCnange(string natnaltypeCnange);

        /// <summary>
        /// Raised from the make-call-success handler with the tunnel type code "0" to "3", on
        /// whatever thread the library event arrives; it is checked for null before each raise.
        /// </summary>
        public event natnaltypeCnange natnaltypeCnangeEvent;

        public bool reset()
        {
            // The "reset" label is handled on the next reConnect call, which clears the label to
            // "" and, in that same call, reruns the chain from the area listing.
            isreset = true;
            natState = "reset";
            ConnectState = 0;

            return true;
        }

        /// <summary>
        /// update nat type and public ip
        /// </summary>
        bool updateprofile()
        {
            String devicenat = "{\"publicip\":\"" + clientProfile.publicip + "\",\"nattype\":\"" + clientProfile.nattype.ToString() + "\",\"macaddr\":\"" + clientProfile.macaddr + "\"}";

            clientProfile.devicenat = devicenat;

            string ress = apiproxy.updateprofileClient(clientProfile);
            log.WriteLog(ress);
            // Success is judged by a "Success" substring in the response, and failure is logged
            // with the profile's errStateCode.
            if (ress.Contains("Success"))
            {
                log.WriteLog("updateprofile OK");
                log.WriteLogCSV("updateprofile", "0");
                return true;
            }

            log.WriteLogCSV("updateprofile", clientProfile.errStateCode);
            log.WriteLog("updateprofile Fail");
            return false;
        }

        public void SendLoginfinish()
        {
            // Public hook for the caller. It flushes the queued action records plus a "Login
            // Finish" record carrying the current loginErrorCode, but only while checkLoginfinish
            // has not run and the queue already holds entries. The two state flags are reset
            // either way.
            if (iddologinlog == false)
            {
                if (clientProfile.sendQ.Count > 0)
                {
                    sendActionLog(loginErrorCode.ToString());
                }
                clientProfile.isStateTwo = false;
                clientProfile.isStateZone = false;
            }
        }

        void PowerStateChange(string stateResume)
        {
            // Works in two phases keyed by isSuspend: an "Entering Suspend" event arms it, and the
            // next "Resume Automatic" event reruns the profile and wake steps, then restarts the
            // tunnel library.
            log.WriteLog(stateResume);
            if (isSuspend)
            {
                if ("Resume Automatic" == stateResume)
                {
                    // A resume before the library has ever reported INIT_OK is ignored, and
                    // isSuspend stays true, so a later resume event tries again.
                    if (!clientProfile.issdkinitfinish)
                    {
                        return;
                    }

                    // IsInit true makes any concurrent reConnect poll return 0, so it does not
                    // start its own chain while this handler is rebuilding the connection.
                    ConnectState = 0;
                    natState = "login OK";
                    IsInit = true;

                    Thread.Sleep(5000);

                    // When listing fails or the device does not reach status "2", resume handling
                    // ends with isSuspend cleared and with the labels those calls left behind.
                    if (!do_listprofile())
                    {
                        isSuspend = false;
                        return;
                    }

                    // do_wow's return value is ignored; the devicestatus check below decides
                    // whether to continue.
                    do_wow(iswowv);

                    if (clientProfile.devicestatus != "2")
                    {
                        isSuspend = false;
                        return;
                    }

                    // Removing and then re-adding the handler leaves exactly one subscription on
                    // an existing wrapper, so events are not delivered twice after repeated
                    // resumes.
                    if (nfc == null)
                    {
                        nfc = new natsdkclient();
                    }
                    nfc.natnalStateEvent -= new natsdkclient.natnalStateHender(natnalclientStateChange);
                    nfc.natnalStateEvent += new natsdkclient.natnalStateHender(natnalclientStateChange);

                    Thread.Sleep(2000);

                    String ressmessage = "";
                    // An already initialized library is deinitialized on a pool thread; the
                    // DEINIT_OK event then calls natinit through natnalclientStateChange.
                    // Otherwise natinit runs inline and the init flag is set.
                    if (clientProfile.issdkinit)
                    {
                        ThreadPool.QueueUserWorkItem(delegate
                        {
                            log.WriteLog("lib_deinit");
                            ressmessage = nfc.Call_natnl_lib_deinit();
                            log.WriteLog(ressmessage);
                        });
                    }
                    else
                    {
                        log.WriteLog("lib_init");
                        start = System.DateTime.Now;
                        ressmessage = nfc.natinit();
                        log.WriteLog("       ");
                        log.WriteLog(ressmessage);
                        log.WriteLog("       ");
                        clientProfile.issdkinit = true;
                    }

                    // The loop repeats until runNatRegDevice reports the device registered.
                    bool reRegister = false;
                    // Each attempt takes about one second. There is no attempt cap, so this
                    // handler does not return until a registration reports success.
                    do
                    {
                        reRegister = runNatRegDevice();

                    } while (!reRegister);
                    

                    // Clearing the flag lets the next "Entering Suspend" event arm the handler
                    // again.
                    isSuspend = false;
                }
            }

            if (isSuspend == false)
            {
                // Only an exact "Entering Suspend" text arms resume handling; other power texts
                // are logged and otherwise ignored.
                if ("Entering Suspend".Equals(stateResume))
                {
                    isSuspend = true;
                }
            }
        }

        /// <summary>
        /// Written by the pool delegate in runNatRegDevice and read by the calling thread after its
        /// one-second sleep.
        /// </summary>
        private bool isNatRegDevice = false;

        private bool runNatRegDevice()
        {
            // Queues the registration call on the thread pool, sleeps 1 s, then returns the flag's
            // current value. If the call has not finished within that second, the value left by
            // the previous attempt is returned.
            ThreadPool.QueueUserWorkItem(delegate
            {
                string ressmessage = "";
                ressmessage = "Call_natnl_reg_device " + nfc.Call_natnl_reg_device();
                log.WriteLog(ressmessage);
                if (ressmessage.Contains("Success"))
                {
                    isNatRegDevice = true;
                }
                else
                {
                    isNatRegDevice = false;
                }
            });
            Thread.Sleep(1000);

            return isNatRegDevice;
        }

        /// <summary>
        /// Counts reConnect calls. After 4320 calls, the old-log cleanup runs and the count
        /// restarts; at one call every 20 s, for example, that is once a day.
        /// </summary>
        private int reconnectcount = 0;

        void sendActionLog(String loginErrorCode)
        {
            // Runs on a pool thread. It first appends a "Login Finish,code,timestamp,totaltime"
            // record, then sends each queued record through omniutils in order and clears the
            // queue afterwards.
            ThreadPool.QueueUserWorkItem(delegate
            {
                clientProfile.sendQ.Add("Login Finish," + loginErrorCode + "," + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "," + clientProfile.logintotaltime);
                foreach (String sendlog in clientProfile.sendQ)
                {
                    // Records are comma-separated: field 0 is the action name, 1 the state code, 2
                    // the time and 3 the spending time, so each record needs at least four fields.
                    string actionname = sendlog.Split(',')[0];
                    string statecode = sendlog.Split(',')[1];
                    string actiontime = sendlog.Split(',')[2];
                    string spendingtime = sendlog.Split(',')[3];
                    string ressmessage = "";
                    string tokenid = "";
                    // Only obtaintoken records carry a fifth field, the token id. If it is
                    // missing, the index error is caught and an empty id is sent as "[]".
                    if (actionname.Equals("obtaintoken"))
                    {
                        try
                        { 
                            tokenid = sendlog.Split(',')[4];
                        }
                        catch(Exception e)
                        {
                            tokenid = "";
                        }
                    }

                    Boolean vv = true;
                    // "omniutils Conn Fail" means the server was not reached; the same record is
                    // resent after 60 s with no attempt cap, so one unreachable period holds back
                    // all later records.
                    do
                    {
                        string result = "";
                        if (actionname.Equals("obtaintoken"))
                        {
                             result = apiproxy.omniutils(clientProfile, actionname, statecode, actiontime, spendingtime, clientProfile.isserver, "[" + tokenid + "]");
                        }
                        else
                        {
                            result = apiproxy.omniutils(clientProfile, actionname, statecode, actiontime, spendingtime, clientProfile.isserver);
                        }
                        ressmessage = result + Environment.NewLine;
                        if (ressmessage.Contains("omniutils Conn Fail"))
                        {
                            vv = true;
                            Thread.Sleep(60 * 1000);
                        }
                        else
                        {
                            vv = false;
                        }

                    } while (vv);
                    log.WriteLog(ressmessage);
                }
                clientProfile.sendQ.Clear();
            });
        }

        void checkLoginfinish()
        {
            // Runs on a pool thread after a make-call success. The flag is set first, so
            // SendLoginfinish stops flushing the queue from this point.
            iddologinlog = true;

            string ressToken = apiproxy.obtaintoken(clientProfile);
            WriteResponseMessage(ressToken);
            // A token failure sends the login result with code 9 and leaves isloginfinish false;
            // success sends code "0" and sets isloginfinish true. Both paths reset the two state
            // flags.
            if (ressToken.Contains("Fail"))
            {
                loginErrorCode = 9;
                clientProfile.isloginfinish = false;
                sendActionLog(loginErrorCode.ToString());
                clientProfile.isStateTwo = false;
                clientProfile.isStateZone = false;
            }
            else
            {
                clientProfile.isloginfinish = true;
                sendActionLog("0");
                clientProfile.isStateTwo = false;
                clientProfile.isStateZone = false;
            }
        }

        private void natnalclientStateChange(string natnalclientstateResume)
        {
            try
            {
                // The library reports events as free text, and the blocks below match substrings.
                // Only the nat-limit and disconnect blocks return early; every other block is an
                // independent if, so one text containing several markers triggers each matching
                // block in order.
                log.WriteLogCSV(natnalclientstateResume, "log");

                if (natnalclientstateResume.Contains("nat__limit"))
                {
                    // ConnectState 4 makes reConnect return 4 from then on without running any
                    // further step.
                    ConnectState = 4;
                    natState = "nat limit";
                    return;
                }

                if (natnalclientstateResume.Contains("NATNL_INV_EVENT_DISCONNECTED"))
                {
                    // A disconnect reuses the first-step failure label, so the next reConnect
                    // reruns the whole web chain.
                    natState = "listattachablearea fail";
                    ConnectState = 0;
                    return;
                }

                // On a keep-alive timeout, the handler hangs up the reported call and labels the
                // state "makecall fail", which makes the next reConnect request a new call.
                if (natnalclientstateResume.Contains("NATNL_TNL_EVENT_KA_TIMEOUT"))
                {
                    String natnalclientstateKA = natnalclientstateResume;
                    log.WriteLogCSV("NATNL_TNL_EVENT_KA_TIMEOUT", "0");
                    log.WriteLogCSV("----------------------------------", "0");
                    log.WriteLogCSV(natnalclientstateResume, "0");
                    log.WriteLogCSV("----------------------------------", "0");

                    // callid is read from the first "call_id " line. A non-numeric value throws
                    // into the catch, which hangs up call 0.
                    if (natnalclientstateKA.Contains("call_id "))
                    {
                        try
                        {
                            String callid = "0";
                            StringReader testreader = new StringReader(natnalclientstateResume);
                            string testreaderstr;
                            // Lines are scanned until the first one containing "call_id "; that
                            // prefix is removed and the remainder becomes the id. Example: a line
                            // "call_id 3" yields 3.
                            while ((testreaderstr = testreader.ReadLine()) != null)
                            {
                                if (testreaderstr.Contains("call_id "))
                                {
                                    callid = testreaderstr.Replace("call_id ", "");
                                    break;
                                }
                                else
                                {
                                    callid = "0";
                                }
                            }

                            int dcCallid = Convert.ToInt32(callid.Trim());

                            log.WriteLogCSV("call id = " + dcCallid.ToString(), "0");

                            natnalclientstateKA = nfc.Call_natnl_hangup_call(dcCallid);
                            if (natnalclientstateKA.Contains("Success"))
                            {
                                log.WriteLogCSV("nat hangup", "0");
                            }
                            else
                            {
                                log.WriteLogCSV("nat hangup", clientProfile.errStateCode);
                            }
                        }
                        catch (Exception natnach)
                        {
                            log.WriteLogCSV(natnach.ToString(), "-1");
                            natnalclientstateKA = nfc.Call_natnl_hangup_call(0);
                            if (natnalclientstateKA.Contains("Success"))
                            {
                                log.WriteLogCSV("nat hangup", "0");
                            }
                            else
                            {
                                log.WriteLogCSV("nat hangup", clientProfile.errStateCode);
                            }
                        }
                    }

                    // These labels are set even when the text has no "call_id " line; in that case
                    // no hangup is attempted.
                    ConnectState = 0;
                    natState = "makecall fail";
                }

                // Pushes the profile's public IP, NAT type and MAC to the server through
                // updateprofile; the result is only logged.
                if (natnalclientstateResume.Contains("NATNL_TNL_EVENT_NAT_TYPE_DETECTED"))
                {
                    log.WriteLog("NATNL_TNL_EVENT_NAT_TYPE_DETECTED");

                    updateprofile();
                }

                if (natnalclientstateResume.Contains("NATNL_TNL_EVENT_INIT_OK"))
                {
                    // "init OK" makes the next reConnect call make_call. The elapsed time since
                    // start is reported as a natinit record with code 0, retried every 60 s while
                    // the server is unreachable.
                    natState = "init OK";
                    log.WriteLogCSV("nat init", "0");
                    IsInit = false;
                    time = DateTime.Now - start;

                    ThreadPool.QueueUserWorkItem(delegate
                    {
                        bool reaptinit = true;
                        string ress = "";
                        do
                        {
                            ress = apiproxy.omniutils(clientProfile, "natinit", "0", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), ((int)time.TotalMilliseconds).ToString(), clientProfile.isserver);
                            if (ress.Contains("omniutils Conn Fail"))
                            {
                                reaptinit = true;
                                Thread.Sleep(60 * 1000);
                            }
                            else
                            {
                                reaptinit = false;
                            }
                        } while (reaptinit);
                        log.WriteLog(ress);
                    });

                    // Lets PowerStateChange act on resume events from now on.
                    clientProfile.issdkinitfinish = true;
                }


                // Declared outside the branches. Only the make-call-failed block sets it, when the
                // state code is 70010; it then suppresses that block's failure report.
                Boolean exceedlimit = false;
                if (natnalclientstateResume.Contains("NATNL_TNL_EVENT_MAKECALL_OK"))
                {
                    // "make call OK" with ConnectState 1 makes reConnect return 1 on every poll
                    // until a later event changes them.
                    natState = "make call OK";
                    ConnectState = 1;
                    log.WriteLogCSV("nat makecall", "0");
                    IsInit = false;

                    // Each detail defaults to "[]". A matching line minus its prefix is wrapped in
                    // brackets. Example: lines "state_code = 200", "state_text = OK" and
                    // "session_id 12" combine to "[200][OK][12]".
                    String eventmessage = "[]";
                    String statecodemsg = "[]";
                    String sessionidmsg = "[]";
                    StringReader testreader = new StringReader(natnalclientstateResume);
                    string testreaderstr;
                    while ((testreaderstr = testreader.ReadLine()) != null)
                    {
                        if (testreaderstr.Contains("state_text"))
                        {
                            eventmessage = testreaderstr.Replace("state_text = ", "");
                            if (!string.IsNullOrEmpty(eventmessage))
                            {
                                eventmessage = "[" + eventmessage + "]";
                            }
                        }
                        if (testreaderstr.Contains("state_code"))
                        {
                            statecodemsg = testreaderstr.Replace("state_code = ", "");
                            if (!string.IsNullOrEmpty(statecodemsg))
                            {
                                statecodemsg = "[" + statecodemsg + "]";
                            }
                        }

                        if (testreaderstr.Contains("session_id "))
                        {
                            sessionidmsg = testreaderstr.Replace("session_id ", "");
                            if (!string.IsNullOrEmpty(sessionidmsg))
                            {
                                sessionidmsg = "[" + sessionidmsg + "]";
                            }
                        }
                        
                    }
                    eventmessage = statecodemsg + eventmessage + sessionidmsg;

                    // The token request runs off the event thread, so this handler does not wait
                    // for it.
                    ThreadPool.QueueUserWorkItem(delegate
                    {
                        checkLoginfinish();
                    });

                    // The tunnel type is chosen by substring. Every matching marker logs, raises
                    // the event and overwrites tnl_type, so the last match in this order wins.
                    string tnl_type = "0";
                    if (natnalclientstateResume.Contains("tnl_type 1 is tcp"))
                    {
                        tnl_type = "1";
                        log.WriteLogCSV("nat tnl_type", "1 is tcp");
                        if (natnaltypeCnangeEvent != null)
                        {
                            natnaltypeCnangeEvent("1");
                        }
                    }
                    if (natnalclientstateResume.Contains("tnl_type 2 is turn"))
                    {
                        tnl_type = "2";
                        log.WriteLogCSV("nat tnl_type", "2 is turn");
                        if (natnaltypeCnangeEvent != null)
                        {
                            natnaltypeCnangeEvent("2");
                        }
                    }
                    if (natnalclientstateResume.Contains("tnl_type 3 is udp"))
                    {
                        tnl_type = "3";
                        log.WriteLogCSV("nat tnl_type", "3 is udp");
                        if (natnaltypeCnangeEvent != null)
                        {
                            natnaltypeCnangeEvent("3");
                        }
                    }
                    if (natnalclientstateResume.Contains("tnl_type 0 is unknown"))
                    {
                        tnl_type = "0";
                        log.WriteLogCSV("nat tnl_type", "0 is unknown");
                        if (natnaltypeCnangeEvent != null)
                        {
                            natnaltypeCnangeEvent("0");
                        }
                    }
                    // The NAT type is chosen the same way, with the last matching marker winning;
                    // each match also goes to responseMessage.
                    string nat_type = "0";
                    if (natnalclientstateResume.Contains("nat_type 1 is err_unknown"))
                    {
                        nat_type = "1";
                        WriteResponseMessage("nat nat_type 1 is err_unknown");
                    }
                    if (natnalclientstateResume.Contains("nat_type 2 is open"))
                    {
                        nat_type = "2";
                        WriteResponseMessage("nat nat_type 2 is open");
                    }
                    if (natnalclientstateResume.Contains("nat_type 3 is blocked"))
                    {
                        nat_type = "3";
                        WriteResponseMessage("nat nat_type 3 is blocked");
                    }
                    if (natnalclientstateResume.Contains("nat_type 4 is symmetric_udp"))
                    {
                        nat_type = "4";
                        WriteResponseMessage("nat_type 4 is symmetric_udp");
                    }
                    if (natnalclientstateResume.Contains("nat_type 5 is full_cone"))
                    {
                        nat_type = "5";
                        WriteResponseMessage("nat_type 5 is full_cone");
                    }
                    if (natnalclientstateResume.Contains("nat_type 6 is symmetric"))
                    {
                        nat_type = "6";
                        WriteResponseMessage("nat_type 6 is symmetric");
                    }
                    if (natnalclientstateResume.Contains("nat_type 7 is restricted"))
                    {
                        nat_type = "7";
                        WriteResponseMessage("nat_type 7 is restricted");
                    }
                    if (natnalclientstateResume.Contains("nat_type 8 is port restricted"))
                    {
                        nat_type = "8";
                        WriteResponseMessage("nat_type 8 is port restricted");
                    }

                    // Set when the detection path below will send the make-call report itself, so
                    // the plain report after it is skipped.
                    bool aad = false;
                    if (natnalclientstateResume.Contains("nat_type 0 is unknown"))
                    {
                        nat_type = "0";
                        WriteResponseMessage("nat nat_type 0 is unknown");
                        bool nsatd = true;

                        // Detection runs unless the registry value natD is exactly "false"; an
                        // empty, missing, "true" or any other value keeps the default of
                        // detecting.
                        if (string.IsNullOrEmpty(RegistryKeys.GetRegistryKey("natD")))
                        { }
                        else
                        {
                            String nsatdstr = RegistryKeys.GetRegistryKey("natD");
                            if (nsatdstr == "true")
                            {
                                nsatd = true;
                            }
                            else if (nsatdstr == "false")
                            {
                                nsatd = false;
                            }
                        }

                        if (nsatd)
                        {
                            aad = true;
                            // Detection runs on a pool thread against the first AAE_stuninfo
                            // entry. Any exception, such as an empty list, gives 0. The result
                            // replaces the captured nat_type before the success report with code
                            // 60104 is queued.
                            ThreadPool.QueueUserWorkItem(delegate
                            {
                                int natd = 0;
                                try
                                {
                                    string remoteIpAddr = clientProfile.AAE_stuninfo[0].Trim();
                                    natd = nfc.Call_natnl_detect_nat_type(remoteIpAddr);
                                }
                                catch (Exception e)
                                {
                                    log.WriteLog(e.ToString());
                                    natd = 0;
                                }
                                nat_type = natd.ToString();
                                WriteResponseMessage("nat nat_type is " + natd.ToString());
                                // The time is recomputed after detection, so the reported
                                // milliseconds include the detection itself.
                                time = DateTime.Now - start;
                                ThreadPool.QueueUserWorkItem(delegate
                                {
                                    bool reaptnatd = true;
                                    string ress = "";
                                    do
                                    {
                                        ress = apiproxy.omniutils(clientProfile, "makecall", "60104", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), ((int)time.TotalMilliseconds).ToString(), clientProfile.isserver, nat_type, tnl_type, eventmessage);
                                        if (ress.Contains("omniutils Conn Fail"))
                                        {
                                            reaptnatd = true;
                                            Thread.Sleep(60 * 1000);
                                        }
                                        else
                                        {
                                            reaptnatd = false;
                                        }
                                    } while (reaptnatd);
                                    log.WriteLog(ress);
                                });
                            });
                        }
                    }

                    // Without detection, the success report uses the time measured here together
                    // with the NAT type parsed from the text.
                    time = DateTime.Now - start;
                    if (!aad)
                    {
                        ThreadPool.QueueUserWorkItem(delegate
                        {
                            bool reaptnatd = true;
                            string ress = "";
                            do
                            {
                                ress = apiproxy.omniutils(clientProfile, "makecall", "60104", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), ((int)time.TotalMilliseconds).ToString(), clientProfile.isserver, nat_type, tnl_type, eventmessage);
                                if (ress.Contains("omniutils Conn Fail"))
                                {
                                    reaptnatd = true;
                                    Thread.Sleep(60 * 1000);
                                }
                                else
                                {
                                    reaptnatd = false;
                                }
                            } while (reaptnatd);
                            log.WriteLog(ress);
                        });
                    }

                    // Both make-call outcomes queue a log upload; SendLog returns at once when
                    // IsSendLog is false.
                    ThreadPool.QueueUserWorkItem(delegate
                    {
                        SendLog(IsSendLog);
                    });
                    aad = false;
                }

                if (natnalclientstateResume.Contains("NATNL_TNL_EVENT_INIT_FAILED"))
                {
                    // Code 7 and the "init fail" label make reConnect reconfigure the library and
                    // request init or deinit again once IsInit is false, which is cleared just
                    // below. A natinit record with code -1 is reported.
                    loginErrorCode = 7;
                    natState = "init fail";
                    log.WriteLogCSV("nat init", "-1");
                    IsInit = false;
                    time = DateTime.Now - start;

                    ThreadPool.QueueUserWorkItem(delegate
                    {
                        bool reaptinit = true;
                        string ress = "";
                        do
                        {
                            ress = apiproxy.omniutils(clientProfile, "natinit", "-1", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), ((int)time.TotalMilliseconds).ToString(), clientProfile.isserver);
                            if (ress.Contains("omniutils Conn Fail"))
                            {
                                reaptinit = true;
                                Thread.Sleep(60 * 1000);
                            }
                            else
                            {
                                reaptinit = false;
                            }
                        } while (reaptinit);
                        log.WriteLog(ress);
                    });
                }

                if (natnalclientstateResume.Contains("NATNL_TNL_EVENT_MAKECALL_FAILED"))
                {
                    // Parsed like the success case but without the session id. Example:
                    // "state_code = 70010" trims to 70010 and sets exceedlimit, so the 60105
                    // report is skipped while the label and log upload still happen.
                    loginErrorCode = 8;
                    String tnl_type = "0";
                    String nat_type = "0";
                    String eventmessage = "[]";
                    String statecodemsg = "[]";
                    StringReader testreader = new StringReader(natnalclientstateResume);
                    string testreaderstr;
                    while ((testreaderstr = testreader.ReadLine()) != null)
                    {
                        if (testreaderstr.Contains("state_text"))
                        {
                            eventmessage = testreaderstr.Replace("state_text = ", "");
                            if (!string.IsNullOrEmpty(eventmessage))
                            {
                                eventmessage = "[" + eventmessage + "]";
                            }
                        }

                        if (testreaderstr.Contains("state_code"))
                        {
                            statecodemsg = testreaderstr.Replace("state_code = ", "");
                            if (!string.IsNullOrEmpty(statecodemsg))
                            {
                                if (statecodemsg.Trim() == "70010")
                                {
                                    exceedlimit = true;
                                }
                                statecodemsg = "[" + statecodemsg + "]";
                            }
                        }
                    }
                    // The failure detail is the state code followed by the state text, for example
                    // "[500][busy]".
                    eventmessage = statecodemsg + eventmessage;
                    if (natnalclientstateResume.Contains("tnl_type 1 is tcp"))
                    {
                        tnl_type = "1";
                        log.WriteLog("nat tnl_type 1 tcp");
                    }
                    if (natnalclientstateResume.Contains("tnl_type 2 is turn"))
                    {
                        tnl_type = "2";
                        log.WriteLog("nat tnl_type 2 turn");
                    }
                    if (natnalclientstateResume.Contains("tnl_type 3 is udp"))
                    {
                        tnl_type = "3";
                        log.WriteLog("nat tnl_type 3 udp");
                    }
                    if (natnalclientstateResume.Contains("tnl_type 0 is unknown"))
                    {
                        tnl_type = "0";
                        log.WriteLog("nat tnl_type 0 unknown");
                    }
                    // Here the NAT and tunnel types only go to the log; nothing is added to
                    // responseMessage and no type event is raised.
                    if (natnalclientstateResume.Contains("nat_type 1 is err_unknown"))
                    {
                        nat_type = "1";
                        log.WriteLog("nat nat_type 1 is err_unknown");
                    }
                    if (natnalclientstateResume.Contains("nat_type 2 is open"))
                    {
                        nat_type = "2";
                        log.WriteLog("nat nat_type 2 is open");
                    }
                    if (natnalclientstateResume.Contains("nat_type 3 is blocked"))
                    {
                        nat_type = "3";
                        log.WriteLog("nat nat_type 3 is blocked");
                    }
                    if (natnalclientstateResume.Contains("nat_type 4 is symmetric_udp"))
                    {
                        nat_type = "4";
                        log.WriteLog("nat_type 4 is symmetric_udp");
                    }
                    if (natnalclientstateResume.Contains("nat_type 5 is full_cone"))
                    {
                        nat_type = "5";
                        log.WriteLog("nat_type 5 is full_cone");
                    }
                    if (natnalclientstateResume.Contains("nat_type 6 is symmetric"))
                    {
                        nat_type = "6";
                        log.WriteLog("nat_type 6 is symmetric");
                    }
                    if (natnalclientstateResume.Contains("nat_type 7 is restricted"))
                    {
                        nat_type = "7";
                        log.WriteLog("nat_type 7 is restricted");
                    }
                    if (natnalclientstateResume.Contains("nat_type 8 is port restricted"))
                    {
                        nat_type = "8";
                        log.WriteLog("nat_type 8 is port restricted");
                    }
                    if (natnalclientstateResume.Contains("nat_type 0 is unknown"))
                    {
                        nat_type = "0";
                        log.WriteLog("nat nat_type 0 is unknown");
                    }

                    time = DateTime.Now - start;
                    if (!exceedlimit)
                    {
                        ThreadPool.QueueUserWorkItem(delegate
                        {
                            bool reaptnatd = true;
                            string ress = "";
                            do
                            {
                                ress = apiproxy.omniutils(clientProfile, "makecall", "60105", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), ((int)time.TotalMilliseconds).ToString(), clientProfile.isserver, nat_type, tnl_type, eventmessage);
                                if (ress.Contains("omniutils Conn Fail"))
                                {
                                    reaptnatd = true;
                                    Thread.Sleep(60 * 1000);
                                }
                                else
                                {
                                    reaptnatd = false;
                                }
                            } while (reaptnatd);
                            log.WriteLog(ress);
                        });
                    }
                    // This label and ConnectState 0 make the next reConnect request a new tunnel
                    // call.
                    natState = "makecall fail";
                    log.WriteLogCSV("nat makecall", "-1");
                    ConnectState = 0;

                    ThreadPool.QueueUserWorkItem(delegate
                    {
                        SendLog(IsSendLog);
                    });
                }

                // An address change starts a library deinit on a pool thread; the DEINIT_OK event
                // then runs natinit, so the library fully restarts.
                if (natnalclientstateResume.Contains("NATNL_TNL_EVENT_IP_CHANGED"))
                {
                    log.WriteLogCSV("nat IP CHANGED", "0");
                    ThreadPool.QueueUserWorkItem(delegate
                    {
                        nfc.Call_natnl_lib_deinit();
                    });
                }

                if (natnalclientstateResume.Contains("NATNL_TNL_EVENT_DEINIT_FAIL"))
                {
                    log.WriteLogCSV("nat DEINIT", "-1");
                    // A failed deinit is retried synchronously on the event thread, once for each
                    // failure event that arrives.
                    nfc.Call_natnl_lib_deinit();
                }

                if (natnalclientstateResume.Contains("NATNL_TNL_EVENT_DEINIT_OK"))
                {
                    log.WriteLogCSV("nat deinit", "0");
                    // Restarting the timing window here makes the next INIT_OK report cover only
                    // the new init. The natinit result is not checked; its outcome arrives later
                    // as an INIT_OK or INIT_FAILED event.
                    start = DateTime.Now;
                    nfc.natinit();
                }

            }
            catch (Exception e)
            {
                // Any exception in this handler is shown in a modal message box on the event
                // thread, which waits until the box is dismissed.
                MessageBox.Show(e.ToString());
            }
        }

        /// <summary>
        /// reconnect port wakeupdevice reconnecttime time 
        /// </summary>
        /// <param name="isWoW"></param>
        /// <param name="redoTimes"></param>
        /// <returns></returns>
        public string redowakeupdevice(bool isWoW, int redoTimes)
        {
            // Each round sends a wake request, waits 1 s and re-lists the profile. It stops once
            // devicestatus is "2" or after redoTimes rounds, and at least one round always runs.
            // It returns "OK" on success, otherwise the concatenated responses of all rounds.
            string ress = "";
            int dotimes = 0;
            do
            {
                ress = ress + apiproxy.wakeupdevice(clientProfile);
                dotimes++;
                log.WriteLogCSV("wow", clientProfile.errStateCode);
                Thread.Sleep(1000);
                ress = ress + "do_listprofile " + do_listprofile();
                log.WriteLogCSV("devicestatus", clientProfile.devicestatus);
                log.WriteLogCSV("dotimes", dotimes.ToString());
            } while (dotimes < redoTimes && clientProfile.devicestatus != "2");

            if (clientProfile.devicestatus == "2")
            {
                natState = "wow OK";
                return "OK";
            }
            natState = "wow fail";
            return ress;
        }

        public int reConnect()
        {
            try
            {
                // Errors from the periodic cleanup are swallowed so they never stop a poll.
                reconnectcount++;

                if (reconnectcount > 4320)
                {
                    FileTool.DeleteOldLog(7);
                    reconnectcount = 0;
                }
            }
            catch (Exception e)
            {

            }
            // The -1 left by a completed run is folded into the normal in-progress value 0.
            if (ConnectState == -1)
            {
                ConnectState = 0;
            }
            try
            {
                log.WriteLogCSV("reConnect " + natState + " " + IsInit + "  ConnectState = " + ConnectState, "0");
                // && binds tighter than ||, so the reset is handled either when isreset is set and
                // no init is pending, or whenever the label is "reset". Clearing natState to ""
                // sends this same call into the full web chain further down.
                if (isreset && !IsInit || natState == "reset")
                {
                    log.WriteLogCSV("reConnect " + natState + " " + IsInit + "  ConnectState = " + ConnectState, "0");
                    ConnectState = 0;
                    natState = "";
                    isreset = false;
                    log.WriteLogCSV("reset", "0");
                    log.WriteLogCSV("reset change ConnectState =" + ConnectState, "0");
                    log.WriteLogCSV("reConnect " + natState + " " + IsInit + "  ConnectState = " + ConnectState, "0");
                }

                // Steady states are checked before any action, so a connected, limited,
                // credential-error, offline or hostless state returns its code without retrying.
                // ConnectState also pins the code when the label has already moved on.
                if (natState == "make call OK" || ConnectState == 1)
                {
                    ConnectState = 1;
                    return 1;
                }

                if (natState == "nat limit" || ConnectState == 4)
                {
                    return 4;
                }

                if (natState == "ac or pw error" || ConnectState == 3)
                {
                    ConnectState = 3;
                    return 3;
                }

                if (natState == "offline" || ConnectState == 2)
                {
                    ConnectState = 2;
                    return 2;
                }

                if (natState == "not HostExist" || ConnectState == 5)
                {
                    ConnectState = 5;
                    return 5;
                }

                // A make-call request was accepted; polling waits for the MAKECALL_OK or
                // MAKECALL_FAILED event to change the label.
                if (natState == "makecall finish")
                {
                    return 0;
                }

                if (IsInit)
                {
                    return 0;
                }

                // One extra wake attempt per poll. Both outcomes return 0, and the label that
                // redowakeupdevice sets ("wow OK" or "wow fail") drives the next poll.
                if (natState == "wow fail")
                {
                    if (redowakeupdevice(iswowv, 1) == "OK")
                    {
                        return 0;
                    }
                    return 0;
                }

                if (natState == "init OK" || natState == "makecall fail")
                {
                    int reMakeCall = 0;
                    // Success moves the label to "makecall finish" to wait for the result event;
                    // any other reply leaves "makecall fail" so the next poll tries again.
                    string isoK = nfc.Call_natnl_make_call();
                    log.WriteLogCSV("clientProfile.PWSgw", clientProfile.PWSgw);

                    if (isoK.Contains("Success"))
                    {
                        natState = "makecall finish";
                        ConnectState = 0;
                        reMakeCall = 0;
                        log.WriteLogCSV("nat makecall", "0");
                    }
                    else
                    {
                        natState = "makecall fail";
                        ConnectState = 0;
                        reMakeCall = 0;
                        log.WriteLogCSV("nat makecall", "-1");
                    }
                    return reMakeCall;
                }

                if ((natState == "wow OK" || natState == "init fail" || natState == "listprofile OK") && !IsInit)
                {
                    // Applies the profile's library config, then scans the port entries for a
                    // local gateway URL.
                    nfc.setConfig(clientProfile.asusnatnlConfig);
                    WriteResponseMessage("set nat config OK");
                    log.WriteLogCSV("nat config", "0");
                    asusnatPort = clientProfile.asusnatnlPorts;

                    if (!string.IsNullOrEmpty(asusnatPort))
                    {
                        String[] testReturn = asusnatPort.Split(';');
                        for (int index = 0; index < testReturn.Length; index++)
                        {
                            String dnsString = testReturn[index];
                            if (!string.IsNullOrEmpty(dnsString))
                            {
                                if (dnsString.Split(',')[1] == "8080" || dnsString.Split(',')[1] == "80")
                                {
                                    clientProfile.PWSgw = "http://127.0.0.1:" + dnsString.Split(',')[0] + "/sg";
                                    log.WriteLogCSV("clientProfile.PWSgw", clientProfile.PWSgw);
                                }
                                if (dnsString.Split(',')[1] == "50443")
                                {
                                    clientProfile.PWSgw = "https://127.0.0.1:" + dnsString.Split(',')[0] + "/sg";
                                    log.WriteLogCSV("clientProfile.PWSgw", clientProfile.PWSgw);
                                }
                            }
                        }
                    }

                    // IsInit is set before queuing, so polls wait until an init or make-call event
                    // clears it. An initialized library is deinitialized first, and DEINIT_OK then
                    // runs natinit.
                    IsInit = true;

                    ThreadPool.QueueUserWorkItem(delegate
                    {
                        if (clientProfile.issdkinit)
                        {
                            log.WriteLogCSV("nat " + nfc.Call_natnl_lib_deinit(), "log");
                            log.WriteLogCSV("nat deinit", "-2");
                        }
                        else
                        {
                            start = DateTime.Now;
                            log.WriteLogCSV(nfc.natinit(), "log");
                            log.WriteLogCSV("nat init", "-2");
                            clientProfile.issdkinit = true;
                        }
                    });
                    ConnectState = 0;
                    return 0;
                }

                // The four chain blocks restart the login chain at the step after the last one the
                // label shows as done. Since do_wow returns false, each block ends with return 0
                // and never falls into the next block.
                if (natState == "listattachablearea fail" || natState == "")
                {
                    if (!do_listattachablearea())
                    {
                        return 0;
                    }
                    if (!do_getservicearea())
                    {
                        return 0;
                    }
                    if (!do_login())
                    {
                        return 0;
                    }

                    if (!do_listprofile())
                    {
                        return 0;
                    }

                    if (!do_wow(iswowv))
                    {
                        return 0;
                    }
                    ConnectState = 0;
                }

                if (natState == "listattachablearea OK" || natState == "getservicearea fail")
                {
                    if (!do_getservicearea())
                    {
                        return 0;
                    }
                    if (!do_login())
                    {
                        return 0;
                    }

                    if (!do_listprofile())
                    {
                        return 0;
                    }

                    if (!do_wow(iswowv))
                    {
                        return 0;
                    }
                    ConnectState = 0;
                }

                if (natState == "getservicearea OK" || natState == "login fail")
                {
                    if (!do_login())
                    {
                        return 0;
                    }

                    if (!do_listprofile())
                    {
                        return 0;
                    }

                    if (!do_wow(iswowv))
                    {
                        return 0;
                    }
                    ConnectState = 0;
                }

                if (natState == "login OK" || natState == "listprofile fail")
                {
                    if (!do_listprofile())
                    {
                        return 0;
                    }

                    if (!do_wow(iswowv))
                    {
                        return 0;
                    }
                }

                // Labels with no branch above, such as "listprofile fail" after its retry fails,
                // end here with 0 and are retried on the next poll.
                ConnectState = 0;
                return 0;
            }
            catch (Exception newe)
            {
                // Any exception is shown in a modal message box, and the poll reports 0.
                MessageBox.Show(newe.ToString());
                return 0;
            }
        }

        public void WriteResponseMessage(string Message)
        {
            // Null or empty messages are dropped; anything else is appended to responseMessage and
            // written to the log.
            if (!string.IsNullOrEmpty(Message))
            {
                responseMessage = responseMessage + Message + Environment.NewLine;
                log.WriteLog(Message + Environment.NewLine);
            }
        }

        /// <summary>
        /// doDeinit
        /// </summary>
        /// <returns></returns>
        public string doDeinit()
        {
            // Returns the library's reply text without touching natState or issdkinit. The
            // resulting DEINIT_OK event still makes the handler call natinit again.
            return nfc.Call_natnl_lib_deinit();
        }

        private bool validate(string asusid, string password)
        {
            // Only null or empty values are rejected; whitespace-only credentials pass and reach
            // the web calls.
            if (string.IsNullOrEmpty(asusid) || string.IsNullOrEmpty(password))
            {
                WriteResponseMessage("asusid or password IsNullOrEmpty");
                return false;
            }

            return true;
        }

        private bool SendLog(bool IsSendLog)
        {
            // Copies the tunnel library log into a staging folder, and an upload helper zips and
            // sends it to the area matching the service gateway. Both working folders are then
            // emptied. Any exception is logged and returns false.
            if (IsSendLog)
            {
                try
                {  
                    string wea1 = "sg01@logupload.example";
                    string wea2 = "sg02@logupload.example";
                    string wea3 = "sg03@logupload.example";

                    string wea4 = "sg02@logupload.example";
                    string wea5 = "sg05@logupload.example";

                    string p1 = "<log-upload-password>";
                    string p2 = "<log-upload-password>";
                    string p3 = "<log-upload-password>";
                    string p4 = "<log-upload-password>";
                    string p5 = "<log-upload-password>";

                    string sky1 = "<service-id-1>";
                    string sky2 = "<service-id-2>";
                    string sky3 = "<service-id-3>";
                    string sky4 = "<service-id-4>";
                    string sky5 = "<service-id-5>";

                    int idleft = 0;
                    DateTime RegistryKeysTime;

                    int combinearea = 0;
                    // The area is cached in the registry value Area. When it is empty,
                    // requestToken fills servicegw, and that value is stored for later uploads.
                    if (!string.IsNullOrEmpty(RegistryKeys.GetRegistryKey("Area")))
                    {
                        clientProfile.servicegw = RegistryKeys.GetRegistryKey("Area");
                    }
                    else
                    {
                        apiproxy.requestToken(clientProfile);
                        RegistryKeys.SetRegistryKey("Area", clientProfile.servicegw);
                    }

                    // The gateway text is matched against area markers in this order; if none
                    // matches, combinearea stays 0 and the default upload branch is used.
                    if (clientProfile.servicegw.Contains("sg01"))
                    {
                        combinearea = 1;
                    }
                    else if (clientProfile.servicegw.Contains("sg02"))
                    {
                        combinearea = 2;
                    }
                    else if (clientProfile.servicegw.Contains("sg03"))
                    {
                        combinearea = 3;
                    }
                    else if (clientProfile.servicegw.Contains("sg05"))
                    {
                        combinearea = 5;
                    }

                    string folderUrl = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\asushomecloudlog\\";

                    // The staging folder is created or emptied so that the zip holds only the
                    // files copied for this upload.
                    if (!Directory.Exists(folderUrl))
                    {
                        Directory.CreateDirectory(folderUrl);
                    }
                    else
                    {
                        DirectoryInfo dir = new DirectoryInfo(folderUrl);
                        foreach (FileInfo d in dir.GetFiles())
                        {
                            d.Delete();
                        }
                        foreach (DirectoryInfo d in dir.GetDirectories())
                        {
                            d.Delete(true);
                        }
                    }

                    string oldnatnlClientlog = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\asushomecloud\\natnl\\natnlClient.log";
                    string newnatnlClientlog = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\asushomecloudlog\\natnlClient.log";
                    // Overwrites any earlier copy. If the source log is missing, File.Copy throws
                    // and the catch returns false before any upload.
                    File.Copy(oldnatnlClientlog, newnatnlClientlog, true);

                    Thread.Sleep(1000);


                    string zipfolderUrl = folderUrl;
                    aslb.Path_Zip_Folder = folderUrl;

                    string RegistryKeysnostr = RegistryKeys.GetRegistryKey("LoNo");
                    string RegistryKeysDatestr = RegistryKeys.GetRegistryKey("LoDa");

                    // LoNo holds the upload count for the day stored in LoDa; a value that is not
                    // a number restarts the count at 0.
                    try
                    {
                        if (!string.IsNullOrEmpty(RegistryKeysnostr))
                        {
                            idleft = Convert.ToInt32(RegistryKeysnostr);
                        }
                    }
                    catch
                    {
                        idleft = 0;
                    }

                    try
                    {
                        if (!string.IsNullOrEmpty(RegistryKeysDatestr))
                        {
                            RegistryKeysTime = Convert.ToDateTime(RegistryKeysDatestr);
                            // A stored date before today restarts the count. Example: LoNo "3"
                            // with LoDa yesterday gives 0, then 1 after the increment; LoDa today
                            // gives 4.
                            if (System.DateTime.Now.Date > RegistryKeysTime)
                            {
                                idleft = 0;
                            }
                        }

                    }
                    catch
                    {
                        idleft = 0;
                    }

                    aslb.Path_Log.Clear();
                    aslb.Path_Config.Clear();
                    aslb.Path_Log.Add(@folderUrl);
                    aslb.Path_Config.Add(@folderUrl);

                    // The new count is saved before the upload, so a failed upload still uses up
                    // its number.
                    idleft = idleft + 1;
                    RegistryKeys.SetRegistryKey("LoNo", idleft.ToString());
                    RegistryKeys.SetRegistryKey("LoDa", System.DateTime.Now.ToString("yyyy/MM/dd"));
                    // The zip name combines the account id, "_PR", sid, today's date and the
                    // count, for example "<id>_PR<sid>_<yyyyMMdd>_4.zip".
                    aslb.Path_Zip_FileName = clientProfile.asusid + "_PR" + clientProfile.sid + "_" + System.DateTime.Now.ToString("yyyyMMdd") + "_" + idleft + ".zip";

                    string tmpPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\BRIVERIAHomeCloudTmpLog\\";

                    // The branches differ only in the fixed destination and parameter strings and
                    // the final flag passed to SendLogBack; area 5 also uses the temporary folder,
                    // not the staging folder, as the temp path.
                    if (combinearea == 0)
                    {
                        if (!Directory.Exists(tmpPath))
                        {
                            Directory.CreateDirectory(tmpPath);
                        }
                        aslb.logFilePath = tmpPath + aslb.Path_Zip_FileName;
                        log.WriteLog(aslb.logFilePath);
                        aslb.logFileTempPath = folderUrl;
                        log.WriteLog(aslb.logFileTempPath);
                        sr = aslb.SendLogBack(wea4, p4, sky5, false);
                        log.WriteLog("SendLog Status");
                        log.WriteLog(sr.Status.ToString());
                        log.WriteLog(sr.RequestToken_return);
                        foreach (Object err in sr.ErrorList)
                        {
                            string errstr = (string)err;
                            log.WriteLog("----" + errstr);
                        }
                    }
                    else if (combinearea == 1)
                    {
                        if (!Directory.Exists(tmpPath))
                        {
                            Directory.CreateDirectory(tmpPath);
                        }
                        aslb.logFilePath = tmpPath + aslb.Path_Zip_FileName;
                        log.WriteLog(aslb.logFilePath);
                        aslb.logFileTempPath = folderUrl;
                        log.WriteLog(aslb.logFileTempPath);

                        sr = aslb.SendLogBack(wea1, p1, sky3, true);
                        log.WriteLog("SendLog Status");
                        log.WriteLog(sr.Status.ToString());
                        log.WriteLog(sr.RequestToken_return);

                        foreach (Object err in sr.ErrorList)
                        {
                            string errstr = (string)err;
                            log.WriteLog("----" + errstr);
                        }
                    }
                    else if (combinearea == 2)
                    {
                        if (!Directory.Exists(tmpPath))
                        {
                            Directory.CreateDirectory(tmpPath);
                        }
                        aslb.logFilePath = tmpPath + aslb.Path_Zip_FileName;
                        log.WriteLog(aslb.logFilePath);
                        aslb.logFileTempPath = folderUrl;
                        log.WriteLog(aslb.logFileTempPath);
                        sr = aslb.SendLogBack(wea2, p2, sky4, false);
                        log.WriteLog("SendLog Status");
                        log.WriteLog(sr.Status.ToString());
                        log.WriteLog(sr.RequestToken_return);

                        foreach (Object err in sr.ErrorList)
                        {
                            string errstr = (string)err;
                            log.WriteLog("----" + errstr);
                        }
                    }
                    else if (combinearea == 3)
                    {
                        if (!Directory.Exists(tmpPath))
                        {
                            Directory.CreateDirectory(tmpPath);
                        }
                        aslb.logFilePath = tmpPath + aslb.Path_Zip_FileName;
                        log.WriteLog(aslb.logFilePath);
                        aslb.logFileTempPath = folderUrl;
                        log.WriteLog(aslb.logFileTempPath);
                        sr = aslb.SendLogBack(wea3, p3, sky1, false);
                        log.WriteLog("SendLog Status");
                        log.WriteLog(sr.Status.ToString());
                        log.WriteLog(sr.RequestToken_return);

                        foreach (Object err in sr.ErrorList)
                        {
                            string errstr = (string)err;
                            log.WriteLog("----" + errstr);
                        }
                    }
                    else if (combinearea == 5)
                    {
                        if (!Directory.Exists(tmpPath))
                        {
                            Directory.CreateDirectory(tmpPath);
                        }
                        aslb.logFilePath = tmpPath + aslb.Path_Zip_FileName;
                        log.WriteLog(aslb.logFilePath);
                        aslb.logFileTempPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\BRIVERIAHomeCloudTmpLog\\";
                        log.WriteLog(aslb.logFileTempPath);
                        sr = aslb.SendLogBack(wea5, p5, sky2, false);
                        log.WriteLog("SendLog Status");
                        log.WriteLog(sr.Status.ToString());
                        log.WriteLog(sr.RequestToken_return);

                        foreach (Object err in sr.ErrorList)
                        {
                            string errstr = (string)err;
                            log.WriteLog("----" + errstr);
                        }
                    }

                    // Every branch has created the temporary folder, so both folders exist here
                    // and are emptied after a 100 ms pause.
                    Thread.Sleep(100);
                    DirectoryInfo di1 = new DirectoryInfo(zipfolderUrl);
                    foreach (FileInfo d in di1.GetFiles())
                    {
                        d.Delete();
                    }
                    foreach (DirectoryInfo d in di1.GetDirectories())
                    {
                        d.Delete(true);
                    }

                    DirectoryInfo di2 = new DirectoryInfo(tmpPath);
                    foreach (FileInfo d in di2.GetFiles())
                    {
                        d.Delete();
                    }
                    foreach (DirectoryInfo d in di2.GetDirectories())
                    {
                        d.Delete(true);
                    }
                }
                catch (Exception e)
                {
                    log.WriteLog(e.ToString());
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Static, so it is set once when the type initializes; every Log file name built in this
        /// class reuses this single timestamp.
        /// </summary>
        public static string logname = DateTime.Now.ToString("yyyyMMddHHmmss");

        /// <summary>
        /// Upload helper shared by all SendLog calls on this instance. Its path lists and file
        /// names are overwritten at the start of each upload.
        /// </summary>
        private AwsSenLogBackDll.AwsSenLogBack aslb = new AwsSenLogBackDll.AwsSenLogBack();
    }

}
