/*
 * Builds a ShellPersistedDataChanged command with four params: the current service ID, the data
 * type, the refresh state and whether the message should also go back to its sender. The XML is
 * put together by string concatenation, turned into UTF-16 bytes and written into the pipe message
 * inside the constructor, so a new instance is already filled.
 */
using System;
using System.Text;
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.pipelib.NamedPipes;

namespace dramevel.nw.nwbc.desktopagent.commands
{
    public class ShellPersistedDataChangedCommand : PipeMessage
    {
        public ShellPersistedDataChangedCommand( String currentServiceId, PersistedDataType dataType, RefreshDataState refreshState, Boolean toSender )
        {
            String commandString = "";
            commandString +=
            "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
            commandString +=
            " <NwbcDA:Command name=\"ShellPersistedDataChanged\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
            commandString +=
            "\t <NwbcDA:params>\n";
            commandString +=
            "\t   <NwbcDA:param name=\"ServiceID\">";
            commandString +=
             EncodingTools.EncodeForXml( currentServiceId );
            commandString +=
            "</NwbcDA:param>\n";
            commandString +=
            "\t   <NwbcDA:param name=\"DataType\">";
            commandString +=
             EncodingTools.EncodeForXml( dataType );
            commandString +=
            "</NwbcDA:param>\n";
            commandString +=
            "\t   <NwbcDA:param name=\"RefreshState\">";
            commandString +=
             EncodingTools.EncodeForXml( refreshState );
            commandString +=
            "</NwbcDA:param>\n";
            commandString +=
            "\t   <NwbcDA:param name=\"SendBackToSender\">";
            // The Boolean is passed through its own EncodeForXml overload; its text form is
            // decided there, not here.
            commandString +=
             EncodingTools.EncodeForXml( toSender );
            commandString +=
            "</NwbcDA:param>\n";
            commandString +=
            "\t </NwbcDA:params>\n";
            commandString +=
            " </NwbcDA:Command>\n";

            byte[] bytes = Encoding.Unicode.GetBytes( commandString );
            // Encoding.Unicode matches the UTF-16 named in the header; a 400-character command
            // becomes 800 bytes.
            Write( bytes, 0, bytes.Length );
        }

        /// <summary>
        /// Sealed so the virtual call in the constructor always reaches this pass-through.
        /// </summary>
        public sealed override void Write( byte[] buffer, int offset, int count )
        {
            base.Write( buffer, offset, count );
        }
    }
}
