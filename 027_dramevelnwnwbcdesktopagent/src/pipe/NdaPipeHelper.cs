namespace dramevel.nw.nwbc.desktopagent.pipe
{
    // Note: We may not inherit from NdaPipeBase, because this looses our static declarations here
    class NdaPipeHelper
    {
        /// <summary>
        /// The declared UTF-16 encoding matches the Unicode decoding used when tracing messages.
        /// </summary>
        public const string g_XMLHeader = "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
        public const string XML_NS = "NwbcDA:";
        public const string XML_NS_DECL = "xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\"";
        public const string XML_NS_OP = "<NwbcDA:";
        public const string XML_NS_CL = "</NwbcDA:";
    }
}
