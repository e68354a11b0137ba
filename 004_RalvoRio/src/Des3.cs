using System.Security.Cryptography;

namespace RalvoRio
{
    /// <summary>Triple DES in ECB mode with PKCS7 padding; ECB takes no IV, so the iv given is not used.</summary>
    public static class Des3
    {
        public static byte[] Des3EncodeECB(byte[] key, byte[] iv, byte[] data)
        {
            using (TripleDES des = Create(key))
            using (ICryptoTransform t = des.CreateEncryptor())
                return t.TransformFinalBlock(data, 0, data.Length);
        }

        public static byte[] Des3DecodeECB(byte[] key, byte[] iv, byte[] data)
        {
            using (TripleDES des = Create(key))
            using (ICryptoTransform t = des.CreateDecryptor())
                return t.TransformFinalBlock(data, 0, data.Length);
        }

        private static TripleDES Create(byte[] key)
        {
            TripleDES des = TripleDES.Create();
            des.Mode = CipherMode.ECB;
            des.Padding = PaddingMode.PKCS7;
            des.Key = key;
            return des;
        }
    }
}
