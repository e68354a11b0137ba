/*
 * Converts between local DateTime values and counts of seconds since the epoch, treating the epoch
 * as UTC and shifting it to local time in both directions.
 */
using System;

namespace SelriNex.Utility
{
    class Times
    {
        public static double GetTimestamp(DateTime now)
        {
            // The epoch has Kind Unspecified, which ToLocalTime treats as UTC. Subtracting its
            // local equivalent from a local now gives the seconds since the epoch, rounded to a
            // whole number by Convert.ToInt64.
            TimeSpan ts = now - new DateTime(1970, 1, 1, 0, 0, 0, 0).ToLocalTime();
            return Convert.ToInt64(ts.TotalSeconds);
        }

        public static DateTime ConvertTimestamp2Datetime(double timestamp)
        {
            DateTime dt = new DateTime(1970, 1, 1, 0, 0, 0, 0);
            return dt.AddSeconds(timestamp).ToLocalTime();
        }
    }
}
