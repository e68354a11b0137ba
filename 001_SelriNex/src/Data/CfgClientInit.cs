/*
 * Holds default settings for client initialization as public fields: logging, SIP, STUN and TURN
 * server lists, TLS and ICE flags, call limits and port pairs. CharString128 gives a string a
 * fixed 128-character inline layout when it is marshaled to unmanaged code, and converts
 * implicitly to and from string.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace SelriNex.Data
{
    public class CfgClientInit
    {
        public const int MAX_STR_LEN = 128;

        public struct CharString128
        {
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = MAX_STR_LEN)]
            public string Value;

            public static implicit operator string(CharString128 source)
            {
                return source.Value;
            }
            public static implicit operator CharString128(string source)
            {
                return new CharString128 { Value = source };
            }
        }

        public int LOG_SYSLOG_FACILITY = 0;

        public string DEVICE_ID = "0010019000000000000135@relay.example";
        public string DEVICE_PWD = "001";
        public string LOG_FILE_PATH = "d:\\pjlog.txt";
        public int LOG_FILE_FLAG = 0x1108;
        public int LOG_LOG_LEVEL = 5;

        /// <summary>
        /// The SIP, STUN and TURN lists start empty; nothing in this class adds to them.
        /// </summary>
        public List<string> SIP_SRV = new List<string>();

        public int USE_TLS = 0;
        public int VERIFY_SERVER = 0;
        public int MAX_CALLS = 12;
        public int FORCE_TO_USE_ICE = 1;

        public List<string> STUN_SRV = new List<string>();

        public int USE_STUN = 1;
        public int USE_TURN = 2;

        public List<string> TURN_SRV = new List<string>();
        public string call_id = "";
        public int UPNP_FLAG = 0;
        /// <summary>
        /// USER_PORT_CNT of 2 matches the two entries in each of the four arrays below, and
        /// SRV_PORT_CNT of 1 matches the single entry in LOCAL_PORT and REMOTE_PORT. Changing a
        /// count without changing its arrays would make them disagree.
        /// </summary>
        public int USER_PORT_CNT = 2;

        public string[] LOCAL_DATA = { "4000", "81" };
        public string[] EXTERNAL_DATA = { "4000", "81" };
        public string[] LOCAL_CTL = { "4001", "82" };
        public string[] EXTERNAL_CTL = { "4001", "82" }; 
        
        public int SRV_PORT_CNT = 1;

        public string[] LOCAL_PORT = { "50101" };
        public string[] REMOTE_PORT = { "50443" };

    }
}
