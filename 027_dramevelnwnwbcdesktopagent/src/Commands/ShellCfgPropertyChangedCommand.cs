/*
 * Builds a ShellCfgPropertyChanged command from a CfgEnums property ID and an untyped new value,
 * then writes it as UTF-16 bytes into the pipe message from the constructor.
 */
using System;
using System.Text;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.pipelib.NamedPipes;

namespace dramevel.nw.nwbc.desktopagent.commands
{
    public class ShellCfgPropertyChangedCommand : PipeMessage
    {
        public ShellCfgPropertyChangedCommand( CfgEnums propertyId, Object newValue )
        {
            String commandString = "";
            commandString +=
            "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
            commandString +=
            " <NwbcDA:Command name=\"ShellCfgPropertyChanged\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
            commandString +=
            "\t <NwbcDA:params>\n";
            commandString +=
            "\t   <NwbcDA:param name=\"PropertyID\">";
            commandString +=
             EncodingTools.EncodeForXml( propertyId );
            commandString +=
            "</NwbcDA:param>\n";
            commandString +=
            "\t   <NwbcDA:param name=\"NewValue\">";
            // The new value is an Object, so it goes through EncodeConfigValueForXml rather than
            // EncodeForXml, which is the method used for the property ID.
            commandString +=
             EncodingTools.EncodeConfigValueForXml( newValue );
            commandString +=
            "</NwbcDA:param>\n";
            commandString +=
            "\t </NwbcDA:params>\n";
            commandString +=
            " </NwbcDA:Command>\n";

            // GetBytes emits no byte order mark, so the receiver gets only the characters as
            // two-byte units.
            byte[] bytes = Encoding.Unicode.GetBytes( commandString );
            Write( bytes, 0, bytes.Length );
        }

        /// <summary>
        /// Only forwards to the base Write; sealing it fixes the behaviour of the call made in the
        /// constructor.
        /// </summary>
        public sealed override void Write( byte[] buffer, int offset, int count )
        {
            base.Write( buffer, offset, count );
        }
    }
}
