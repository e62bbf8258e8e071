/*
 * Builds the UrlHandlerGetConnectionForUrl command with a single url parameter, passed through
 * EncodingTools.EncodeForXml. The constructor writes the UTF-16 bytes of the text into the
 * PipeMessage buffer.
 */
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.remoting.implementation;
using System;
using System.Text;

namespace dramevel.nw.nwbc.desktopagent.Commands

{
	public class UrlHandlerGetConnectionForUrl : PipeMessage {
		public UrlHandlerGetConnectionForUrl(String url)
		{
			String sCmdMessageString = "";

			sCmdMessageString += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n"
					+ " <NwbcDA:Command name=\"" + UrlHandlerCmd.UrlHandlerCmdGetConnectionForUrl + "\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n"
					+ "\t <NwbcDA:params>\n"
					+ "\t   <NwbcDA:param name=\"url\">" + EncodingTools.EncodeForXml(url) + "</NwbcDA:param>\n"
					+ "\t </NwbcDA:params>\n"
					+ " </NwbcDA:Command>\n";

			var buffer = Encoding.Unicode.GetBytes(sCmdMessageString);
			this.Write(buffer, 0, buffer.Length);
		}

		/// <summary>
		/// Sealed forwarding override, so a subclass cannot replace the Write that the constructor
		/// calls.
		/// </summary>
		public sealed override void Write(byte[] buffer, int offset, int count)
		{
			base.Write(buffer, offset, count);
		}
	}
}
