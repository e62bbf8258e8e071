namespace dramevel.nw.nwbc
{
    using System.Security;

    /// <summary>
    /// Extension methods shared by all NWBC parts. Kept in the enclosing namespace so a file that imports both
    /// dramevel.nw.nwbc.util and another part's own IsSet extension finds this one first, without ambiguity.
    /// </summary>
    public static class BasicExtensionMethods
    {
        /// <summary>True when the string is neither null nor empty.</summary>
        public static bool IsSet(this string value)
        {
            return !string.IsNullOrEmpty(value);
        }

        /// <summary>True when the secure string is neither null nor empty.</summary>
        public static bool IsSet(this SecureString value)
        {
            return value != null && value.Length > 0;
        }
    }
}
