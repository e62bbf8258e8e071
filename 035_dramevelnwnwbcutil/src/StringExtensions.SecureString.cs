namespace dramevel.nw.nwbc.util
{
    using System.Security;

    public static partial class StringExtensions
    {
        /// <summary>Masks a secret ticket for logging: only its length shows (its characters stay in the secure string).</summary>
        public static string SecureCookieString(this SecureString value)
        {
            return value == null || value.Length == 0 ? "" : "***(" + value.Length + ")";
        }
    }
}
