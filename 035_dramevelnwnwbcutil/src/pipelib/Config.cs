namespace dramevel.nw.nwbc.pipelib.NamedPipes
{
    /// <summary>
    /// Process-wide settings of the pipe messages: the XML namespace prefix (e.g. "NwbcDA") whose elements the
    /// message parser looks for.
    /// </summary>
    public static class Config
    {
        public static string XML_NS { get; private set; }

        public static void SetGlobalXML_NS(string prefix)
        {
            XML_NS = prefix;
        }

        /// <summary>The qualified element name under the global prefix, or the bare name while none is set.</summary>
        internal static string Qualify(string localName)
        {
            string prefix = XML_NS;
            return string.IsNullOrEmpty(prefix) ? localName : prefix + ":" + localName;
        }
    }
}
