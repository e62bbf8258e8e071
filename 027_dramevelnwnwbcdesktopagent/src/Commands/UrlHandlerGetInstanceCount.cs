/*
 * Builds the parameterless UrlHandlerGetInstanceCount command and writes its UTF-16 bytes into the
 * PipeMessage buffer during construction; the encoding matches the one named in the XML
 * declaration.
 */
using dramevel.nw.nwbc.pipelib.NamedPipes;
using System.Text;

namespace dramevel.nw.nwbc.desktopagent.Commands

{
	public class UrlHandlerGetInstanceCount : PipeMessage
	{
		public UrlHandlerGetInstanceCount()
		{
			string sCmdMessageString = "";

			sCmdMessageString += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n"
					+ " <NwbcDA:Command name=\"" + UrlHandlerCmd.UrlHandlerCmdGetInstanceCount + "\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n"
					+ " </NwbcDA:Command>\n";

			var buffer = Encoding.Unicode.GetBytes(sCmdMessageString);
			this.Write(buffer, 0, buffer.Length);
		}

		public sealed override void Write(byte[] buffer, int offset, int count)
		{
			base.Write(buffer, offset, count);
		}
	}
}
