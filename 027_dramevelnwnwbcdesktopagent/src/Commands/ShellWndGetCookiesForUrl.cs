/*
 * Builds a ShellWndGetCookiesForUrl pipe command that asks for the cookies of a URL within a named
 * connection. Both values are XML-encoded into the body, which is written as UTF-16 bytes during
 * construction.
 */
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.pipelib.NamedPipes;

namespace dramevel.nw.nwbc.desktopagent.commands
{
    public class ShellWndGetCookiesForUrl
          : PipeMessage
    {
        public ShellWndGetCookiesForUrl(string connectionName, string url)
        {
            var xml = "";
            xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
            xml += " <NwbcDA:Command name=\"ShellWndGetCookiesForUrl\" " +
                "xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"connectionName\">";
            xml += EncodingTools.EncodeForXml(connectionName);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            // The url sits in a second NwbcDA:params block rather than beside connectionName,
            // using the same one-wrapper-per-param layout as the cookie-added command.
            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"url\">";
            xml += EncodingTools.EncodeForXml(url);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            xml += " </NwbcDA:Command>\n";

            // Two bytes per char, so a 250-char document becomes 500 bytes.
            var bytes = System.Text.Encoding.Unicode.GetBytes(xml);
            Write(bytes, 0, bytes.Length);
        }

        public sealed override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
        }
    }
}
