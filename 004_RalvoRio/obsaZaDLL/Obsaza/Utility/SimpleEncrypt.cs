using System;
using System.Security.Cryptography;
using System.Text;

namespace Obsaza.Utility
{
    /// <summary>
    /// The products' one string cipher: AES over the UTF-8 text, keyed by a string, written out as
    /// Base64 so that a registry value or a request body can hold it. An empty key means the
    /// built-in key. The same text and key always give the same cipher text.
    /// </summary>
    public class SimpleEncrypt
    {
        private const string BuiltInKey = "OmniStore.SimpleEncrypt";

        public string StringEncrypt(string plainText)
        {
            return StringEncrypt(plainText, "");
        }

        public string StringEncrypt(string plainText, string key)
        {
            using (Aes aes = Create(key))
            using (ICryptoTransform t = aes.CreateEncryptor())
            {
                byte[] data = Encoding.UTF8.GetBytes(plainText ?? "");
                return Convert.ToBase64String(t.TransformFinalBlock(data, 0, data.Length));
            }
        }

        public string StringDecrypt(string cipherText)
        {
            return StringDecrypt(cipherText, "");
        }

        public string StringDecrypt(string cipherText, string key)
        {
            using (Aes aes = Create(key))
            using (ICryptoTransform t = aes.CreateDecryptor())
            {
                byte[] data = Convert.FromBase64String(cipherText);
                return Encoding.UTF8.GetString(t.TransformFinalBlock(data, 0, data.Length));
            }
        }

        private static Aes Create(string key)
        {
            byte[] secret = Encoding.UTF8.GetBytes(string.IsNullOrEmpty(key) ? BuiltInKey : key);
            Aes aes = Aes.Create();
            aes.Mode = CipherMode.CBC;
            aes.Padding = PaddingMode.PKCS7;
            using (SHA256 sha = SHA256.Create()) aes.Key = sha.ComputeHash(secret);
            using (MD5 md5 = MD5.Create()) aes.IV = md5.ComputeHash(secret);
            return aes;
        }
    }
}
