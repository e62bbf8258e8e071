/*
 * Four pipe message types build an XML command document in their constructors and store it as the
 * message body. Each constructor appends, in order, a UTF-16 XML declaration, a NwbcDA:Command
 * element whose name attribute selects the operation, and one NwbcDA:params block holding a
 * NwbcDA:param for each argument, with each value passed through EncodingTools.EncodeForXml. The
 * finished string is converted to UTF-16 bytes and handed to Write, so the message is fully
 * populated once construction returns. Window handles also get a trailing XML comment with their
 * hexadecimal value.
 */
using System;
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.pipelib.NamedPipes;

namespace dramevel.nw.nwbc.desktopagent.commands
{
    /// <summary>
    /// Request to create a connection entry; it carries the shell and parent window handles, the
    /// language, two flags, and the system and routing strings.
    /// </summary>
    public class CreateConnectionEntryCommand
        : PipeMessage
    {
        public CreateConnectionEntryCommand(IntPtr hwndShellWnd, IntPtr hwndParentWindow, string language, bool startInitial, bool userDefined, string systemId, string messageServer, string msPort, string sapRouter)
        {
            // The document is assembled by appending pieces in a fixed order, so the parameter
            // order here is the order in the output. The declaration must stay first for the text
            // to be well-formed XML.
            var xml = "";
            xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
            xml += " <NwbcDA:Command name=\"CreateConnectionEntry\" " +
                "xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"hwndShellWnd\">";
            xml += EncodingTools.EncodeForXml(hwndShellWnd);
            // The trailing comment repeats the handle in uppercase hex, so a handle of 0x1A2B
            // gives <!-- 1A2B-->. It follows the closing tag, so it lies outside the param value.
            xml += "</NwbcDA:param><!-- " + hwndShellWnd.ToString("X") + "-->\n";

            xml += "\t   <NwbcDA:param name=\"hwndParentWindow\">";
            xml += EncodingTools.EncodeForXml(hwndParentWindow);
            xml += "</NwbcDA:param><!-- " + hwndParentWindow.ToString("X") + "-->\n";

            xml += "\t   <NwbcDA:param name=\"language\">";
            xml += EncodingTools.EncodeForXml(language);
            xml += "</NwbcDA:param>\n";

            xml += "\t   <NwbcDA:param name=\"startInitial\">";
            xml += EncodingTools.EncodeForXml(startInitial);
            xml += "</NwbcDA:param>\n";

            xml += "\t   <NwbcDA:param name=\"userDefined\">";
            xml += EncodingTools.EncodeForXml(userDefined);
            xml += "</NwbcDA:param>\n";

            // The wire name is systemID, with a capital D, while the argument is systemId. The
            // element name string, not the C# parameter name, is what appears in the message.
            xml += "\t   <NwbcDA:param name=\"systemID\">";
            xml += EncodingTools.EncodeForXml(systemId);
            xml += "</NwbcDA:param>\n";

            xml += "\t   <NwbcDA:param name=\"messageServer\">";
            xml += EncodingTools.EncodeForXml(messageServer);
            xml += "</NwbcDA:param>\n";

            xml += "\t   <NwbcDA:param name=\"msPort\">";
            xml += EncodingTools.EncodeForXml(msPort);
            xml += "</NwbcDA:param>\n";

            xml += "\t   <NwbcDA:param name=\"sapRouter\">";
            xml += EncodingTools.EncodeForXml(sapRouter);
            xml += "</NwbcDA:param>\n";

            xml += "\t </NwbcDA:params>\n";

            xml += " </NwbcDA:Command>\n";

            // Encoding.Unicode is little-endian UTF-16, which matches the declared encoding. Each
            // char becomes two bytes, so a 300-char document gives 600 bytes, and GetBytes adds no
            // byte order mark.
            var bytes = System.Text.Encoding.Unicode.GetBytes(xml);
            // Write is virtual and is called from the constructor. Because the override below is
            // sealed, no further subclass can intercept this call before its own constructor has
            // run.
            Write(bytes, 0, bytes.Length);
        }

        /// <summary>
        /// Only forwards to PipeMessage.Write. Sealing it fixes which implementation the
        /// constructor call dispatches to.
        /// </summary>
        public sealed override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
        }
    }

    /// <summary>
    /// Request to create a shortcut entry, carrying only the parent window handle and the language;
    /// otherwise it has the same layout as the connection command.
    /// </summary>
    public class CreateShortcutEntryCommand
        : PipeMessage
    {
        public CreateShortcutEntryCommand(IntPtr hwndParentWindow, string language)
        {
            var xml = "";
            xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
            xml += " <NwbcDA:Command name=\"CreateShortcutEntry\" " +
                "xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"hwndParentWindow\">";
            xml += EncodingTools.EncodeForXml(hwndParentWindow);
            xml += "</NwbcDA:param><!-- " + hwndParentWindow.ToString("X") + "-->\n";

            xml += "\t   <NwbcDA:param name=\"language\">";
            xml += EncodingTools.EncodeForXml(language);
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

    /// <summary>
    /// A modify request identifies the existing entry by name and uuid.
    /// </summary>
    public class ModifyConnectionEntryCommand
        : PipeMessage
    {
        public ModifyConnectionEntryCommand(IntPtr hwndParentWindow, string language,
                                                string name, string uuid)
        {
            var xml = "";
            xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
            xml += " <NwbcDA:Command name=\"ModifyConnectionEntry\" " +
                "xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"hwndParentWindow\">";
            xml += EncodingTools.EncodeForXml(hwndParentWindow);
            xml += "</NwbcDA:param><!-- " + hwndParentWindow.ToString("X") + "-->\n";

            xml += "\t   <NwbcDA:param name=\"language\">";
            xml += EncodingTools.EncodeForXml(language);
            xml += "</NwbcDA:param>\n";

            xml += "\t   <NwbcDA:param name=\"name\">";
            xml += EncodingTools.EncodeForXml(name);
            xml += "</NwbcDA:param>\n";

            xml += "\t   <NwbcDA:param name=\"uuid\">";
            xml += EncodingTools.EncodeForXml(uuid);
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

    /// <summary>
    /// Same parameters and layout as ModifyConnectionEntryCommand; only the command name attribute
    /// differs.
    /// </summary>
    public class ModifyShortcutEntryCommand
        : PipeMessage
    {
        public ModifyShortcutEntryCommand(IntPtr hwndParentWindow, string language,
                                            string name, string uuid)
        {
            var xml = "";
            xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
            xml += " <NwbcDA:Command name=\"ModifyShortcutEntry\" " +
                "xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"hwndParentWindow\">";
            xml += EncodingTools.EncodeForXml(hwndParentWindow);
            xml += "</NwbcDA:param><!-- " + hwndParentWindow.ToString("X") + "-->\n";

            xml += "\t   <NwbcDA:param name=\"language\">";
            xml += EncodingTools.EncodeForXml(language);
            xml += "</NwbcDA:param>\n";

            xml += "\t   <NwbcDA:param name=\"name\">";
            xml += EncodingTools.EncodeForXml(name);
            xml += "</NwbcDA:param>\n";

            xml += "\t   <NwbcDA:param name=\"uuid\">";
            xml += EncodingTools.EncodeForXml(uuid);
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
