namespace dramevel.nw.nwbc.httpruntime.core
{
    /// <summary>What an HTTP connection needs of the GUI's pipe protocol.</summary>
    public static class HttpConnectionSupport
    {
        /// <summary>The pipe protocol version from which the GUI handles the workplace mode of HTTP connections itself.</summary>
        public const int WSS_PROTOCOL_VERSION_15 = 15;
    }
}
