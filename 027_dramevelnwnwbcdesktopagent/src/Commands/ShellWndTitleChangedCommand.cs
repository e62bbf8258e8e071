/*
 * Builds a ShellWndTitleChanged pipe command that reports a new title for a window handle. The
 * handle and title are XML-encoded into separate params blocks, and the UTF-16 bytes are written
 * during construction.
 */
using System;
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.pipelib.NamedPipes;

namespace dramevel.nw.nwbc.desktopagent.commands
{
    public class ShellWndTitleChangedCommand
        : PipeMessage
    {

        public ShellWndTitleChangedCommand(IntPtr wndHandle, string title)
        {
            var xml = "";
            xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
            xml += " <NwbcDA:Command name=\"ShellWndTitleChanged\" " +
                "xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"wndHandle\">";
            // The handle is encoded without the hex comment that the create and modify commands
            // add.
            xml += EncodingTools.EncodeForXml(wndHandle);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"title\">";
            xml += EncodingTools.EncodeForXml(title);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            xml += " </NwbcDA:Command>\n";

            var bytes = System.Text.Encoding.Unicode.GetBytes(xml);
            // The sealed Write below forwards straight to PipeMessage, so this constructor call
            // always reaches the base implementation.
            Write(bytes, 0, bytes.Length);
        }

        public sealed override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
        }
    }
}
