/*
 * Holds a user id and version for an update request, but ToString returns a single space
 * regardless of either.
 */
using System;
using System.Threading;
using System.Resources;

namespace SelriNex.API.Request
{
    class AutoUpdate
    {
        public string asusid = null;
        public string version = null;
        private static readonly string language = Thread.CurrentThread.CurrentCulture.Name.Replace('-', '_');
        public AutoUpdate(string asusid, string version)
        {
            this.asusid = asusid;
            this.version = version;
        }

        public override string ToString()
        {

            return " ";
        }






    }
}
