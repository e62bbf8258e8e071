/*
 * Builds a ConfigPropertyChanged command as a UTF-16 XML string carrying a property ID and its new
 * value, converts it to bytes and writes them into the message as soon as it is constructed. Both
 * values pass through EncodingTools.EncodeForXml before they are placed between the param tags.
 */
using System;
using System.Text;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.pipelib.NamedPipes;

namespace dramevel.nw.nwbc.desktopagent.commands
{
    public class NdaCfgPropertyChangedCommand : PipeMessage
    {
        public NdaCfgPropertyChangedCommand( String propertyId, String newValue )
        {
            String commandString = "";
            commandString +=
            "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
            commandString +=
            " <NwbcDA:Command name=\"ConfigPropertyChanged\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
            commandString +=
            "\t <NwbcDA:params>\n";
            commandString +=
            "\t   <NwbcDA:param name=\"PropertyID\">";
            commandString +=
             EncodingTools.EncodeForXml( propertyId ) ;
            commandString +=
            "</NwbcDA:param>\n";
            commandString +=
            "\t   <NwbcDA:param name=\"NewValue\">";
            commandString +=
             EncodingTools.EncodeForXml( newValue );
            commandString +=
            "</NwbcDA:param>\n";
            commandString +=
            "\t </NwbcDA:params>\n";
            commandString +=
            " </NwbcDA:Command>\n";

            // Encoding.Unicode gives little-endian UTF-16 with no byte order mark, which matches
            // the encoding named in the XML declaration; each character becomes two bytes.
            byte[] bytes = Encoding.Unicode.GetBytes( commandString );
            Write( bytes, 0, bytes.Length );
        }

        public sealed override void Write( byte[] buffer, int offset, int count )
        {
            base.Write( buffer, offset, count );
        }
    }
}
