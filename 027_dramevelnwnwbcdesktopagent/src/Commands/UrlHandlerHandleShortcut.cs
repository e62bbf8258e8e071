/*
 * Builds the UrlHandlerHandleShortcut command with a window handle, an argument string and its
 * type, each passed through EncodingTools.EncodeForXml. The constructor writes the UTF-16 bytes of
 * the text into the PipeMessage buffer.
 */
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.remoting.implementation;
using System;

namespace dramevel.nw.nwbc.desktopagent.Commands
{
	public class UrlHandlerHandleShortcut : PipeMessage
	{
		public UrlHandlerHandleShortcut(IntPtr wndHandle, string argument, ArgumentType type)
		{
			string sCmdMessageString = "";

			// The type is cast to Int64 before encoding, so it travels as its number rather than
			// its name.
			sCmdMessageString += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n"
					+ " <NwbcDA:Command name=\"" + UrlHandlerCmd.UrlHandlerCmdHandleShortcut + "\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n"
					+ "\t <NwbcDA:params>\n"
					+ "\t   <NwbcDA:param name=\"wndHandle\">" + EncodingTools.EncodeForXml(wndHandle) + "</NwbcDA:param>\n"
					+ "\t   <NwbcDA:param name=\"argument\">" + EncodingTools.EncodeForXml(argument) + "</NwbcDA:param>\n"
					+ "\t   <NwbcDA:param name=\"type\">" + EncodingTools.EncodeForXml((Int64)type) + "</NwbcDA:param>\n"
					+ "\t </NwbcDA:params>\n"
					+ " </NwbcDA:Command>\n";

			var buffer = System.Text.Encoding.Unicode.GetBytes(sCmdMessageString);
			this.Write(buffer, 0, buffer.Length);
		}

		public sealed override void Write(byte[] buffer, int offset, int count)
		{
			base.Write(buffer, offset, count);
		}
	}
}
