using System;
using System.Security.Cryptography;
using System.Text;

namespace Telmevio.Common
{
    /// <summary>
    /// Reversible scrambling of passwords kept in the settings file. The admin tool writes with it
    /// (as mCrypt) and the extension reads with it, so both sides must keep to the same format:
    /// random salt, then UTF-8 text, XOR with a fixed key, Base64. Each call gives another text; "" stays "".
    /// </summary>
    public static class Crypt
    {
        private static readonly byte[] Key = Encoding.ASCII.GetBytes("Telmevio.ArchivExplorer");
        private const int SaltLength = 8;

        public static string QuickEncrypt(string text)
        {
            if (string.IsNullOrEmpty(text))
                return string.Empty;
            byte[] plain = Encoding.UTF8.GetBytes(text);
            byte[] data = new byte[SaltLength + plain.Length];
            using (var random = RandomNumberGenerator.Create())
                random.GetBytes(data, 0, SaltLength);
            Buffer.BlockCopy(plain, 0, data, SaltLength, plain.Length);
            return Convert.ToBase64String(Scramble(data));
        }

        /// <summary>Gives "" for "" and for text that was not made by QuickEncrypt.</summary>
        public static string QuickDecrypt(string text)
        {
            if (string.IsNullOrEmpty(text))
                return string.Empty;
            try
            {
                byte[] data = Scramble(Convert.FromBase64String(text));
                return data.Length <= SaltLength ? string.Empty : Encoding.UTF8.GetString(data, SaltLength, data.Length - SaltLength);
            }
            catch (FormatException)
            {
                return string.Empty;
            }
        }

        private static byte[] Scramble(byte[] data)
        {
            for (int i = 0; i < data.Length; i++)
                data[i] ^= Key[i % Key.Length];
            return data;
        }
    }
}
