using System;
using System.Text;

namespace Obsaza.Utility
{
    /// <summary>
    /// Names and paths as they travel to the service and sit in the registry: Base64 of the UTF-8 text.
    /// </summary>
    public static class SimpleBase64
    {
        public static string Encode(string text)
        {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(text ?? ""));
        }

        public static string Decode(string base64)
        {
            return Encoding.UTF8.GetString(Convert.FromBase64String(base64 ?? ""));
        }
    }
}
