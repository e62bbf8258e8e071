/*
 * Builds a GetTraceLevel request, made of an XML declaration and an empty Command element with no
 * params, and writes it into the pipe message as UTF-16 bytes when constructed.
 */
using System.Text;
using dramevel.nw.nwbc.pipelib.NamedPipes;

namespace dramevel.nw.nwbc.desktopagent.Commands
{
    /// <summary>
    /// Provides a pipe message requesting the current trace level from the main application.
    /// </summary>
    public class UrlHandlerGetTraceLevel : PipeMessage
    {
        public UrlHandlerGetTraceLevel()
        {
            string commandString = "";
            commandString +=
            "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
            commandString +=
            " <NwbcDA:Command name=\"GetTraceLevel\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
            // No params element is written because the request carries no arguments; the Command
            // element closes right after it opens.
            commandString +=
            " </NwbcDA:Command>\n";

            byte[] bytes = Encoding.Unicode.GetBytes( commandString );
            Write( bytes, 0, bytes.Length );
        }

        public sealed override void Write( byte[] buffer, int offset, int count )
        {
            base.Write( buffer, offset, count );
        }
    }
}
