using System;

namespace Obsaza.Utility
{
    /// <summary>
    /// The operating system as a number: major version times ten plus minor version (61 for 6.1).
    /// </summary>
    public static class OSInfo
    {
        public static int GetOSCode()
        {
            Version v = Environment.OSVersion.Version;
            return v.Major * 10 + v.Minor;
        }
    }
}
