/*
 * Builds a SetTraceLevel command carrying a System.Diagnostics.TraceLevel value and writes it as
 * UTF-16 bytes into the pipe message from the constructor.
 */
using System.Diagnostics;
using System.Text;
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.pipelib.NamedPipes;

namespace dramevel.nw.nwbc.desktopagent.Commands
{
    /// <summary>
    /// Provides a pipe message for triggering instances in the main application to apply the given trace level.
    /// </summary>
    public class ShellWndSetTraveLevelCommand : PipeMessage
    {
        public ShellWndSetTraveLevelCommand( TraceLevel level )
        {
            string commandString = "";
            commandString +=
            "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
            commandString +=
            " <NwbcDA:Command name=\"SetTraceLevel\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
            commandString +=
            "\t <NwbcDA:params>\n";
            // The param name is lower camel case, unlike the PascalCase names in the other
            // commands; the receiver must match it exactly as written.
            commandString +=
            "\t   <NwbcDA:param name=\"traceLevel\">";
            // The TraceLevel enum is turned into text by the matching EncodeForXml overload.
            commandString +=
             EncodingTools.EncodeForXml( level );
            commandString +=
            "</NwbcDA:param>\n";
            commandString +=
            "\t </NwbcDA:params>\n";
            commandString +=
            " </NwbcDA:Command>\n";

            byte[] bytes = Encoding.Unicode.GetBytes( commandString );
            Write( bytes, 0, bytes.Length );
        }

        /// <summary>
        /// Sealed pass-through to the base Write.
        /// </summary>
        public sealed override void Write( byte[] buffer, int offset, int count )
        {
            base.Write( buffer, offset, count );
        }
    }
}
