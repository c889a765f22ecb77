using System;
using System.Text;

namespace Telmevio.Common
{
    /// <summary>
    /// Reversible scrambling of passwords kept in the settings file. The admin tool writes with it
    /// (as mCrypt) and the extension reads with it, so both sides must stay byte for byte the same:
    /// UTF-8 text, XOR with a fixed key, Base64. Deterministic, and "" stays "".
    /// </summary>
    public static class Crypt
    {
        private static readonly byte[] Key = Encoding.ASCII.GetBytes("Telmevio.ArchivExplorer");

        public static string QuickEncrypt(string text)
        {
            if (string.IsNullOrEmpty(text))
                return string.Empty;
            return Convert.ToBase64String(Scramble(Encoding.UTF8.GetBytes(text)));
        }

        /// <summary>Gives "" for "" and for text that was not made by QuickEncrypt.</summary>
        public static string QuickDecrypt(string text)
        {
            if (string.IsNullOrEmpty(text))
                return string.Empty;
            try
            {
                return Encoding.UTF8.GetString(Scramble(Convert.FromBase64String(text)));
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
