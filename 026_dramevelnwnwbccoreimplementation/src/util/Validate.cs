namespace dramevel.nw.nwbc.core.implementation.util
{
    /// <summary>Checks of texts the shell's pages use.</summary>
    internal static class Validate
    {
        /// <summary>True for null, empty and blank texts.</summary>
        internal static bool IsNullOrWhiteSpace(string text) => string.IsNullOrWhiteSpace(text);
    }
}
