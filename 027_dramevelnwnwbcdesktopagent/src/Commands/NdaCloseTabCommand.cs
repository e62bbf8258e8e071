/*
 * Builds a CloseTab command naming a shell window handle and a tab id, each passed through
 * EncodingTools.EncodeForXml and each inside its own params element. The constructor writes the
 * UTF-16 bytes of the text into the PipeMessage buffer.
 */
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using System;
using System.Text;

namespace dramevel.nw.nwbc.desktopagent.commands

{
	public class NdaCloseTabCommand : PipeMessage
	{
		public NdaCloseTabCommand(IntPtr wndHandle, string tabId)
		{
			String sCmdMessageString = "";

			sCmdMessageString += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n"
					+ " <NwbcDA:Command name=\"" + NdaCmd.NdaCmdCloseTab + "\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n"
					+ "\t <NwbcDA:params>\n"
					+ "\t   <NwbcDA:param name=\"wndHandle\">" + EncodingTools.EncodeForXml(wndHandle) + "</NwbcDA:param>\n"
					+ "\t </NwbcDA:params>\n"
					+ "\t <NwbcDA:params>\n"
					+ "\t   <NwbcDA:param name=\"tabId\">" + EncodingTools.EncodeForXml(tabId) + "</NwbcDA:param>\n"
					+ "\t </NwbcDA:params>\n"
					+ " </NwbcDA:Command>\n";

			var buffer = Encoding.Unicode.GetBytes(sCmdMessageString);
			this.Write(buffer, 0, buffer.Length);
		}

		/// <summary>
		/// Sealed so no subclass can change what the constructor's call to Write does; it only
		/// forwards to PipeMessage.
		/// </summary>
		public sealed override void Write(byte[] buffer, int offset, int count)
		{
			base.Write(buffer, offset, count);
		}
	}
}
