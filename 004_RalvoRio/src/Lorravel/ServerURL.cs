using System.Collections.Generic;

namespace RalvoRio.Lorravel
{
    /// <summary>
    /// The service addresses of the signed-in session, shared by Form1, AAA, every BulkProcess and
    /// webUpload. AAA.requestToken fills the gateway and the relay lists from the token reply; the
    /// first info relay serves the API calls. The web relay in use moves on to the next one in the
    /// list after a transfer marks it failed (inwebRelayURL_lastConnFail).
    /// </summary>
    public class ServerURL
    {
        public string ServiceGatewayURL = "";
        public List<string> ininfoRelayURL = new List<string>();
        public List<string> inwebRelayURL = new List<string>();
        public bool inwebRelayURL_lastConnFail = false;
        private int webRelayIndex = 0;

        public string infoRelayURL
        {
            get
            {
                lock (this)
                    return ininfoRelayURL.Count > 0 ? ininfoRelayURL[0] : "";
            }
        }

        public string webRelayURL
        {
            get
            {
                lock (this)
                {
                    if (inwebRelayURL.Count == 0) return "";
                    if (inwebRelayURL_lastConnFail)
                    {
                        webRelayIndex++;
                        inwebRelayURL_lastConnFail = false;
                    }
                    webRelayIndex %= inwebRelayURL.Count;
                    return inwebRelayURL[webRelayIndex];
                }
            }
        }
    }
}
