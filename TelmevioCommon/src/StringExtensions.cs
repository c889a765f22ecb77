using System;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Telmevio.Common
{
    public static class StringExtensions
    {
        /// <summary>"True"/"true"/"1"/"yes" give true; anything else, null included, false.</summary>
        public static bool ToBoolean(this string value)
        {
            if (string.IsNullOrWhiteSpace(value))
                return false;
            value = value.Trim();
            return value.Equals("true", StringComparison.OrdinalIgnoreCase) || value == "1" || value.Equals("yes", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>The number, or 0 for null, empty or non-numeric text.</summary>
        public static int ToInt(this string value)
        {
            int result;
            return int.TryParse(value?.Trim(), out result) ? result : 0;
        }

        /// <summary>Replaces every occurrence without regard to case.</summary>
        public static string ReplaceInvariant(this string value, string oldValue, string newValue)
        {
            if (string.IsNullOrEmpty(value) || string.IsNullOrEmpty(oldValue))
                return value;
            return Regex.Replace(value, Regex.Escape(oldValue), (newValue ?? string.Empty).Replace("$", "$$"), RegexOptions.IgnoreCase);
        }

        public static string Quote(this string value, char quote)
        {
            return quote + value + quote;
        }

        /// <summary>Removes one pair of the quote character around the value.</summary>
        public static string TrimMatchingQuotes(this string value, char quote)
        {
            if (value != null && value.Length >= 2 && value[0] == quote && value[value.Length - 1] == quote)
                return value.Substring(1, value.Length - 2);
            return value;
        }

        /// <summary>The matches of the pattern, joined; the value itself for an empty or invalid pattern.</summary>
        public static string FilterByRegex(this string value, string regex)
        {
            if (string.IsNullOrEmpty(value) || string.IsNullOrEmpty(regex))
                return value;
            try
            {
                return string.Concat(Regex.Matches(value, regex).Cast<Match>().Select(m => m.Value));
            }
            catch (ArgumentException)
            {
                return value;
            }
        }

        /// <summary>Removes all white space.</summary>
        public static string TrimInline(this string value)
        {
            return value == null ? null : new string(value.Where(c => !char.IsWhiteSpace(c)).ToArray());
        }

        /// <summary>Base64 of the UTF-8 bytes.</summary>
        public static string ToBase64(this string value)
        {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(value ?? string.Empty));
        }
    }
}
