/*
 * Builds a ShellWndSetConnectionName pipe command that ties a window handle to a connection and
 * its login context: service id, system id, connection name, client, user and language. All seven
 * values share one NwbcDA:params block, each is XML-encoded, and the document is written as UTF-16
 * bytes from the constructor.
 */
using System;
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.pipelib.NamedPipes;

namespace dramevel.nw.nwbc.desktopagent.commands
{
    public class ShellWndSetConnectionNameCommand
        : PipeMessage
    {
        public ShellWndSetConnectionNameCommand(IntPtr wndHandle, string serviceUuid,

                                                string systemId, string connectionName,
                                                string client, string user, string language)
        {
            var xml = "";
            xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
            xml += " <NwbcDA:Command name=\"ShellWndSetConnectionName\" " +
                "xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"wndHandle\">";
            // Unlike the create and modify commands, no hex comment follows the handle here, so
            // the element holds only the encoded value.
            xml += EncodingTools.EncodeForXml(wndHandle);
            xml += "</NwbcDA:param>\n";

            // The serviceUuid argument is sent under the wire name serviceId.
            xml += "\t   <NwbcDA:param name=\"serviceId\">";
            xml += EncodingTools.EncodeForXml(serviceUuid);
            xml += "</NwbcDA:param>\n";

            xml += "\t   <NwbcDA:param name=\"systemId\">";
            xml += EncodingTools.EncodeForXml(systemId);
            xml += "</NwbcDA:param>\n";

            xml += "\t   <NwbcDA:param name=\"connectionName\">";
            xml += EncodingTools.EncodeForXml(connectionName);
            xml += "</NwbcDA:param>\n";

            xml += "\t   <NwbcDA:param name=\"client\">";
            xml += EncodingTools.EncodeForXml(client);
            xml += "</NwbcDA:param>\n";

            xml += "\t   <NwbcDA:param name=\"user\">";
            xml += EncodingTools.EncodeForXml(user);
            xml += "</NwbcDA:param>\n";

            xml += "\t   <NwbcDA:param name=\"language\">";
            xml += EncodingTools.EncodeForXml(language);
            xml += "</NwbcDA:param>\n";

            xml += "\t </NwbcDA:params>\n";

            xml += " </NwbcDA:Command>\n";

            var bytes = System.Text.Encoding.Unicode.GetBytes(xml);
            // Write runs while the object is still being constructed. The sealed override means
            // the call goes straight to PipeMessage.Write.
            Write(bytes, 0, bytes.Length);
        }

        public sealed override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
        }
    }
}
