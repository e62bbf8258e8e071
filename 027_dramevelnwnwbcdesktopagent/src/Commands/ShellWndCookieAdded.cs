/*
 * Builds a ShellWndCookieAdded pipe command that reports a cookie header for a connection and URL.
 * The constructor assembles the XML body and writes it as UTF-16 bytes before construction
 * returns.
 */
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.pipelib.NamedPipes;

namespace dramevel.nw.nwbc.desktopagent.commands
{
    public class ShellWndCookieAdded
        : PipeMessage
    {

        public ShellWndCookieAdded(string connectionName, string url, string setCookieHeaderCmd)
        {
            var xml = "";
            xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
            xml += " <NwbcDA:Command name=\"ShellWndCookieAdded\" " +
                "xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"connectionName\">";
            xml += EncodingTools.EncodeForXml(connectionName);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            // Each param gets its own NwbcDA:params wrapper here, so the body holds three params
            // blocks rather than one block with three entries.
            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"url\">";
            xml += EncodingTools.EncodeForXml(url);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            xml += "\t <NwbcDA:params>\n";
            // The setCookieHeaderCmd argument travels under the wire name responseHeader.
            xml += "\t   <NwbcDA:param name=\"responseHeader\">";
            xml += EncodingTools.EncodeForXml(setCookieHeaderCmd);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            xml += " </NwbcDA:Command>\n";

            var bytes = System.Text.Encoding.Unicode.GetBytes(xml);
            Write(bytes, 0, bytes.Length);
        }

        public sealed override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
        }
    }
}
