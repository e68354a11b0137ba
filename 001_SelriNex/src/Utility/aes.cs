using System.Security.Cryptography;

namespace SelriNex.Utility
{
    /// <summary>
    /// Rijndael with the block and key size chosen by the enums; ECB (no IV is given) with PKCS7
    /// padding, so DecryptData returns exactly what EncryptData was given.
    /// </summary>
    public class aes
    {
        public enum nBlock { B128 = 128 }
        public enum nKey { K128 = 128 }

        public byte[] EncryptData(ref byte[] data, ref byte[] key, nBlock block, nKey keySize)
        {
            using (RijndaelManaged rijndael = create(key, block, keySize))
            {
                return rijndael.CreateEncryptor().TransformFinalBlock(data, 0, data.Length);
            }
        }

        public byte[] DecryptData(ref byte[] data, ref byte[] key, nBlock block, nKey keySize)
        {
            using (RijndaelManaged rijndael = create(key, block, keySize))
            {
                return rijndael.CreateDecryptor().TransformFinalBlock(data, 0, data.Length);
            }
        }

        private static RijndaelManaged create(byte[] key, nBlock block, nKey keySize)
        {
            RijndaelManaged rijndael = new RijndaelManaged();
            rijndael.BlockSize = (int)block;
            rijndael.KeySize = (int)keySize;
            rijndael.Key = key;
            rijndael.Mode = CipherMode.ECB;
            rijndael.Padding = PaddingMode.PKCS7;
            return rijndael;
        }
    }
}
