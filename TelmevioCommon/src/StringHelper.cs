/*
 * Escapes text for the archive search and makes random strings of capital letters and digits.
 */
using System;
using System.Linq;
using System.Text;

namespace Telmevio.Common
{
    public static class StringHelper
    {
        private static readonly Random _random = new Random();
        private const string SearchOperators = "\\*?\"";

        /// <summary>Escapes the characters the archive search reads as operators, so a value is found as written.</summary>
        public static string EscapeString(string value)
        {
            // Null and empty values come back as they are.
            if (string.IsNullOrEmpty(value))
                return value;
            var result = new StringBuilder();
            foreach (char c in value)
            {
                // Example: a*b becomes a\*b, and a lone backslash becomes two.
                if (SearchOperators.IndexOf(c) >= 0)
                    result.Append('\\');
                result.Append(c);
            }
            return result.ToString();
        }

        public static string GetRandomString(int length)
        {
            const string chars = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789";
            // Random is not thread-safe, so all calls share one lock; length 0 gives "".
            lock (_random)
                return new string(Enumerable.Range(0, length).Select(i => chars[_random.Next(chars.Length)]).ToArray());
        }
    }
}
