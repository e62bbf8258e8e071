namespace dramevel.nw.nwbc.util
{
    using System;
    using System.Runtime.InteropServices;
    using System.Security;
    using System.Security.Cryptography;
    using System.Text;

    /// <summary>
    /// String extensions used across the NWBC parts (hashing, escaping, secure strings, truncation).
    /// </summary>
    public static partial class StringExtensions
    {
        /// <summary>True when <paramref name="other"/> is not set, or when it equals the value.</summary>
        public static bool IsEqualOnlyIfSet(this string value, string other)
        {
            return string.IsNullOrEmpty(other) || string.Equals(value, other, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>Copies the string into a read-only SecureString; null stays null.</summary>
        public static SecureString AsSecureString(this string value)
        {
            if (value == null)
            {
                return null;
            }
            var secure = new SecureString();
            foreach (char c in value)
            {
                secure.AppendChar(c);
            }
            secure.MakeReadOnly();
            return secure;
        }

        /// <summary>Reads a SecureString back into a plain string; null stays null.</summary>
        public static string AsString(this SecureString value)
        {
            if (value == null)
            {
                return null;
            }
            IntPtr ptr = Marshal.SecureStringToGlobalAllocUnicode(value);
            try
            {
                return Marshal.PtrToStringUni(ptr, value.Length);
            }
            finally
            {
                Marshal.ZeroFreeGlobalAllocUnicode(ptr);
            }
        }

        /// <summary>Masks a cookie or ticket for logging: its length and first characters only.</summary>
        public static string SecureCookieString(this string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return "";
            }
            return value.Substring(0, Math.Min(4, value.Length / 4)) + "***(" + value.Length + ")";
        }

        public static string UrlDecode(this string value)
        {
            return ConvertUtils.UrlDecode(value);
        }

        /// <summary>Upper-case hex SHA-512 of the UTF-8 bytes.</summary>
        public static string Sha512(this string value)
        {
            using (var sha = SHA512.Create())
            {
                return ToHex(sha.ComputeHash(Encoding.UTF8.GetBytes(value)));
            }
        }

        /// <summary>Upper-case hex MD5 of the UTF-8 bytes (32 characters).</summary>
        public static string Md5(this string value)
        {
            using (var md5 = MD5.Create())
            {
                return ToHex(md5.ComputeHash(Encoding.UTF8.GetBytes(value)));
            }
        }

        /// <summary>
        /// Hash used for persistence identifiers. The framework has no SHA-3, so the strongest hash it
        /// offers stands in.
        /// </summary>
        public static string Sha3Hash(this string value)
        {
            return value.Sha512();
        }

        public static string XmlEscape(this string value)
        {
            return value == null ? null : SecurityElement.Escape(value);
        }

        public static string XmlUnescape(this string value)
        {
            if (value == null)
            {
                return null;
            }
            return value.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", "\"").Replace("&apos;", "'").Replace("&amp;", "&");
        }

        /// <summary>Shortens to <paramref name="maxLength"/> characters by cutting out the middle.</summary>
        public static string TruncateMiddle(this string value, int maxLength)
        {
            if (value == null || value.Length <= maxLength)
            {
                return value;
            }
            int head = (maxLength - 3) / 2;
            int tail = maxLength - 3 - head;
            return value.Substring(0, head) + "..." + value.Substring(value.Length - tail);
        }

        /// <summary>Shortens to <paramref name="maxLength"/> characters by cutting off the end.</summary>
        public static string TruncateRight(this string value, int maxLength)
        {
            if (value == null || value.Length <= maxLength)
            {
                return value;
            }
            return value.Substring(0, Math.Max(0, maxLength - 3)) + "...";
        }

        /// <summary>A JavaScript string literal (single-quoted), or null for null.</summary>
        public static string ToJSString(this string value)
        {
            if (value == null)
            {
                return "null";
            }
            var sb = new StringBuilder("'");
            foreach (char c in value)
            {
                switch (c)
                {
                    case '\\': sb.Append("\\\\"); break;
                    case '\'': sb.Append("\\'"); break;
                    case '"': sb.Append("\\\""); break;
                    case '\n': sb.Append("\\n"); break;
                    case '\r': sb.Append("\\r"); break;
                    case '\t': sb.Append("\\t"); break;
                    default:
                        if (c < ' ' || c == '\u2028' || c == '\u2029')
                        {
                            sb.Append("\\u").Append(((int)c).ToString("x4"));
                        }
                        else
                        {
                            sb.Append(c);
                        }
                        break;
                }
            }
            return sb.Append('\'').ToString();
        }

        /// <summary>The last <paramref name="count"/> characters (the whole string when it is shorter).</summary>
        public static string GetLast(this string value, int count)
        {
            return count >= value.Length ? value : value.Substring(value.Length - count);
        }

        /// <summary>The value for a trace: "(null)" for null, else quoted.</summary>
        public static string ToDebugString(this object value)
        {
            return value == null ? "(null)" : "'" + value + "'";
        }

        private static string ToHex(byte[] bytes)
        {
            var sb = new StringBuilder(bytes.Length * 2);
            foreach (byte b in bytes)
            {
                sb.Append(b.ToString("X2"));
            }
            return sb.ToString();
        }
    }
}
