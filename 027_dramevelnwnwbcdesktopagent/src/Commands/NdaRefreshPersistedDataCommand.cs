/*
 * Builds a RefreshPersistedData command naming a service, a persisted data type and a refresh
 * state, turns it into UTF-16 XML and writes the bytes into the pipe message from the constructor.
 * The two enum arguments go through their EncodeForXml overloads, so their text form is whatever
 * those overloads produce.
 */
using System;
using System.Text;
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.pipelib.NamedPipes;

namespace dramevel.nw.nwbc.desktopagent.commands
{
    public class NdaRefreshPersistedDataCommand : PipeMessage
    {
        public NdaRefreshPersistedDataCommand( String serviceId, PersistedDataType dataType, RefreshDataState refreshState )
        {
            String commandString = "";
            commandString +=
            "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
            commandString +=
            " <NwbcDA:Command name=\"RefreshPersistedData\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
            commandString +=
            "\t <NwbcDA:params>\n";
            commandString +=
            "\t   <NwbcDA:param name=\"ServiceID\">";
            commandString +=
             EncodingTools.EncodeForXml( serviceId );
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
            "\t </NwbcDA:params>\n";
            commandString +=
            " </NwbcDA:Command>\n";

            byte[] bytes = Encoding.Unicode.GetBytes( commandString );
            // Write is called during construction, so the finished message already holds the whole
            // command; a 300-character string, for example, is written as 600 bytes.
            Write( bytes, 0, bytes.Length );
        }

        /// <summary>
        /// Sealed so no subclass can change what the constructor's Write call does.
        /// </summary>
        public sealed override void Write( byte[] buffer, int offset, int count )
        {
            base.Write( buffer, offset, count );
        }
    }
}
