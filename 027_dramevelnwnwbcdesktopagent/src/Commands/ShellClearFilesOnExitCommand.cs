/*
 * Builds a ShellClearFilesOnExit command carrying a single DataType param and writes its UTF-16
 * bytes into the pipe message during construction.
 */
using System;
using System.Text;
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.pipelib.NamedPipes;

namespace dramevel.nw.nwbc.desktopagent.commands
{
    public class ShellClearFilesOnExitCommand : PipeMessage
    {
        public ShellClearFilesOnExitCommand( PersistedDataType dataType )
        {
            String commandString = "";
            commandString +=
            "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
            commandString +=
            " <NwbcDA:Command name=\"ShellClearFilesOnExit\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
            // The DataType param sits directly inside the Command element, with no enclosing
            // params element as the other commands have.
            commandString +=
            "\t   <NwbcDA:param name=\"DataType\">";
            commandString +=
             EncodingTools.EncodeForXml( dataType );
            commandString +=
            "</NwbcDA:param>\n";
            commandString +=
            " </NwbcDA:Command>\n";

            byte[] bytes = Encoding.Unicode.GetBytes( commandString );
            Write( bytes, 0, bytes.Length );
        }

        /// <summary>
        /// Sealed pass-through to the base Write, so a subclass cannot redirect the constructor's
        /// call.
        /// </summary>
        public sealed override void Write( byte[] buffer, int offset, int count )
        {
            base.Write( buffer, offset, count );
        }
    }
}
