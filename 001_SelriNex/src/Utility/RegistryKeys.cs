/*
 * Reads and writes string values under one fixed subkey of HKEY_CURRENT_USER. Only the value named
 * UPD is transformed: SetRegistryKey DES-encrypts it with the key and IV below, Base64-encodes the
 * result and swaps '+' for '%', and GetRegistryKey undoes those steps in reverse order. Every
 * other name is stored and read as plain text.
 */
using System;
using System.Linq;
using System.Text;
using Microsoft.Win32;
using System.Security.Cryptography;
using System.IO;

namespace SelriNex.Utility 
{
    public static class RegistryKeys
    {
        /// <summary>
        /// The UTF-8 bytes of these strings are used directly as the DES key and IV, and DES needs
        /// exactly 8 bytes for each, so a string of another byte length makes CreateEncryptor and
        /// CreateDecryptor throw. Changing either value also makes UPD values stored earlier fail
        /// to decrypt, and GetRegistryKey then returns "".
        /// </summary>
        public static string strKey = "KEYPLACE";
        public static string strIV = "IV_PLACE";

        public static string GetRegistryKey(string keyName)
        {
            string data = null;

            string skeyName = @"Software\BRIVERIA\BRIVERIA HomeCloud";
            RegistryKey rHomeCloudKey = Registry.CurrentUser;
            RegistryKey rSubKey = rHomeCloudKey.OpenSubKey(skeyName);

            // A missing subkey or value leaves data null, and that null is returned unchanged for
            // any name other than UPD.
            if (rSubKey != null)
            {
                data = (string)rSubKey.GetValue(keyName);
            }

            try
            {
                // For UPD a null data passes the != "" test, so Replace throws and the catch
                // returns "" instead of null; invalid Base64 or a padding error during decryption
                // end the same way.
                if (keyName.Equals("UPD") && data != "")
                {
                    // Reverses the '+' to '%' swap made by SetRegistryKey so that the Base64
                    // decode sees the original characters.
                    data = data.Replace("%", "+");

                    byte[] srcDataByte = Convert.FromBase64String(data);
              
                    MemoryStream msDecrypt = new MemoryStream();

                    DESCryptoServiceProvider desCrypto = new DESCryptoServiceProvider();

                    CryptoStream csDecrypt = new CryptoStream(msDecrypt, desCrypto.CreateDecryptor(System.Text.Encoding.UTF8.GetBytes(strKey), System.Text.Encoding.UTF8.GetBytes(strIV)), CryptoStreamMode.Write);
                    csDecrypt.Write(srcDataByte, 0, srcDataByte.Length);
                    csDecrypt.FlushFinalBlock();

                    data = System.Text.Encoding.UTF8.GetString(msDecrypt.ToArray());
                }
            }
            catch 
            {
                data = "";
            }
      

            return data;
        }

        public static void SetRegistryKey(string keyName, string keyValue)
        {
            string skeyName = @"Software\BRIVERIA\BRIVERIA HomeCloud";
            RegistryKey rHomeCloudKey = Registry.CurrentUser;
            RegistryKey rSubKey = rHomeCloudKey.CreateSubKey(skeyName);
         
            // Both sides use the DESCryptoServiceProvider defaults (CBC mode, PKCS7 padding), and
            // GetRegistryKey relies on them matching. An empty UPD skips encryption and is stored
            // as "", which GetRegistryKey also returns unchanged.
            if (keyName.Equals("UPD") && keyValue != "")
            {
                byte[] srcDataByte = System.Text.Encoding.UTF8.GetBytes(keyValue);

                MemoryStream msEncrypt = new MemoryStream();
                
                DESCryptoServiceProvider desCrypto = new DESCryptoServiceProvider();

                CryptoStream csEncrypt = new CryptoStream(msEncrypt, desCrypto.CreateEncryptor(System.Text.Encoding.UTF8.GetBytes(strKey), System.Text.Encoding.UTF8.GetBytes(strIV)), CryptoStreamMode.Write);
                csEncrypt.Write(srcDataByte, 0, srcDataByte.Length);
                csEncrypt.FlushFinalBlock();

                // After the swap the stored value contains no '+'; GetRegistryKey maps '%' back
                // before decoding.
                keyValue=  Convert.ToBase64String(msEncrypt.ToArray()).Replace("+","%");
            }
            
            rSubKey.SetValue(keyName, keyValue);
            rSubKey.Close();
            
        }
    }
}
