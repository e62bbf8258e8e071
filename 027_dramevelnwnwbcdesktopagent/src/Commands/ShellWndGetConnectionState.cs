/*
 * Builds a ShellWndGetConnectionState pipe command that names one connection. The single
 * connectionName param is XML-encoded, and the document is encoded as UTF-16 and written into the
 * message inside the constructor.
 */
using System;
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.pipelib.NamedPipes;

namespace dramevel.nw.nwbc.desktopagent.commands
{
    public class ShellWndGetConnectionState
          : PipeMessage
    {
        public ShellWndGetConnectionState(String connectionName)
        {
            var xml = "";
            xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
            xml += " <NwbcDA:Command name=\"ShellWndGetConnectionState\" " +
                "xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"connectionName\">";
            xml += EncodingTools.EncodeForXml(connectionName);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            xml += " </NwbcDA:Command>\n";

            var bytes = System.Text.Encoding.Unicode.GetBytes(xml);
            // Dispatches to the sealed override, so a subclass cannot redirect this write during
            // construction.
            Write(bytes, 0, bytes.Length);
        }

        public sealed override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
        }
    }
}
