/*
 * Builds the fixed XML message for the CloseAll command, which has no parameters. It encodes the
 * text as UTF-16, matching its own declaration, and writes the bytes into the PipeMessage buffer
 * during construction.
 */
using dramevel.nw.nwbc.pipelib.NamedPipes;
using System;
using System.Text;

namespace dramevel.nw.nwbc.desktopagent.commands

{
	public class NdaCloseAllCommand : PipeMessage
	{
		public NdaCloseAllCommand()
		{
			String sCmdMessageString = "";

			sCmdMessageString += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n"
					+ " <NwbcDA:Command name=\"" + NdaCmd.NdaCmdCloseAll + "\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n"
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
