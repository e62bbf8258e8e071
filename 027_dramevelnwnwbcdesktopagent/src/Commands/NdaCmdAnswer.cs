/*
 * Builds the XML result sent back over the pipe for a command: the command name, the HResult, an
 * optional error description and optional extra parameters. Both constructors funnel into
 * InternalCreate, which assembles the text, converts it to UTF-16 bytes and writes them into the
 * PipeAnswer buffer.
 */
using System;
using System.Text;
using System.Collections.Generic;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using static dramevel.nw.nwbc.util.win32.Native;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.desktopagent.utils;

namespace dramevel.nw.nwbc.desktopagent.commands
{
	/// <summary>
	/// Class to simply send the answer to the named pipe test client
	/// </summary>
	public class NdaCmdAnswer : PipeAnswer
	{
		/// <summary>
		/// Realize a new answer
		/// </summary>
		/// <param name="strNdaCmdName">The answer from NWBC</param>
		public NdaCmdAnswer(String strNdaCmdName, HResult hr, String strDescription, Dictionary<String, String> encodedParamMap)
		{
			this.InternalCreate(strNdaCmdName, hr, strDescription, encodedParamMap);
		}

		public NdaCmdAnswer(String strNdaCmdName, HResult hr, String strDescription)
		{
			// Passing null for the map makes InternalCreate skip the extra-parameter loop.
			this.InternalCreate(strNdaCmdName, hr, strDescription, null);
		}

		private void InternalCreate(String strNdaCmdName, HResult hr, String strDescription, Dictionary<String, String> encodedParamMap)
		{
			String sCmdMessageString = "";

			sCmdMessageString += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n"
					+ " <NwbcDA:NdaCmdResult name=\"" + EncodingTools.EncodeForXml(strNdaCmdName) + "\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n"
					+ "\t <NwbcDA:params>\n" + "\t   <NwbcDA:param name=\"hr\">" + EncodingTools.EncodeForXml(hr) + "</NwbcDA:param>\n";

			// The errorDescription param is emitted only for a non-null description; an empty
			// string still yields an empty element.
			if (strDescription != null)
			{
				sCmdMessageString +=
						"\t   <NwbcDA:param name=\"errorDescription\">" + EncodingTools.EncodeForXml(strDescription) + "</NwbcDA:param>\n";
			}

			// Map keys are encoded into the name attribute, but values are copied verbatim, so
			// each value must already be valid XML element content.
			if (encodedParamMap != null)
			{
				foreach (var entry in encodedParamMap)
				{
					var paramName = entry.Key;
					var paramValue = entry.Value; // will not be encoded
					sCmdMessageString += "\t   <NwbcDA:param name=\"" + EncodingTools.EncodeForXml(paramName) + "\">";
					sCmdMessageString += paramValue;
					sCmdMessageString += "</NwbcDA:param>\n";
				}
			}

			sCmdMessageString += "\t </NwbcDA:params>\n"
					+ " </NwbcDA:NdaCmdResult>\n";

			var buffer = System.Text.Encoding.Unicode.GetBytes(sCmdMessageString);
			this.Write(buffer, 0, buffer.Length);
		}
	}
}
