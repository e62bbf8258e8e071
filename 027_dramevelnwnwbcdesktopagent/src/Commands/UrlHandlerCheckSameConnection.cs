/*
 * Builds the UrlHandlerCheckSameConnection command carrying six connection attributes: service id,
 * system id, connection name, client, user and language. All six sit inside one params element,
 * and each is passed through EncodingTools.EncodeForXml. The constructor converts the text to
 * UTF-16 and writes it into the PipeMessage buffer.
 */
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.remoting.implementation;
using System;
using System.Text;

namespace dramevel.nw.nwbc.desktopagent.Commands

{
	public class UrlHandlerCheckSameConnection : PipeMessage
	{
		public UrlHandlerCheckSameConnection(String serviceId, String systemId, String connectionName, String client, String user, String language)
		{
			String sCmdMessageString = "";

			// On the receiving side, NdaCmd.StartElement stores this name attribute as the command
			// name, so it must stay equal to the UrlHandlerCmd constant.
			sCmdMessageString += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n"
					+ " <NwbcDA:Command name=\"" + UrlHandlerCmd.UrlHandlerCmdCheckSameConnection + "\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n"
					+ "\t <NwbcDA:params>\n"
					+ "\t   <NwbcDA:param name=\"serviceId\">" + EncodingTools.EncodeForXml(serviceId) + "</NwbcDA:param>\n"
					+ "\t   <NwbcDA:param name=\"systemId\">" + EncodingTools.EncodeForXml(systemId) + "</NwbcDA:param>\n"
					+ "\t   <NwbcDA:param name=\"connectionName\">" + EncodingTools.EncodeForXml(connectionName) + "</NwbcDA:param>\n"
					+ "\t   <NwbcDA:param name=\"client\">" + EncodingTools.EncodeForXml(client) + "</NwbcDA:param>\n"
					+ "\t   <NwbcDA:param name=\"user\">" + EncodingTools.EncodeForXml(user) + "</NwbcDA:param>\n"
					+ "\t   <NwbcDA:param name=\"language\">" + EncodingTools.EncodeForXml(language) + "</NwbcDA:param>\n"
					+ "\t </NwbcDA:params>\n"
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
