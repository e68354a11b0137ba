namespace RalvoRio.Lorravel
{
    /// <summary>
    /// The figures of the last request (command, Unix time it ended, round trip in ms, size), which
    /// the next request reports to the service in its cookie header.
    /// </summary>
    public class LastCommandOP
    {
        private string lastCommand = "";
        private long lastTimestamp = 0;
        private long lastRTT = 0;
        private long lastSize = 0;

        public void setLastCommandData(string command, long timestamp, long rtt, long size)
        {
            lock (this)
            {
                lastCommand = command ?? "";
                lastTimestamp = timestamp;
                lastRTT = rtt;
                lastSize = size;
            }
        }

        /// <summary>The cookie text given, followed by the last request's figures when there was one.</summary>
        public string AddLastCommandToHeader(string header)
        {
            lock (this)
            {
                if (lastCommand == "") return header;
                return header + "lc=" + lastCommand.Replace(";", "%3B") + ";lt=" + lastTimestamp + ";lr=" + lastRTT + ";ls=" + lastSize;
            }
        }
    }
}
