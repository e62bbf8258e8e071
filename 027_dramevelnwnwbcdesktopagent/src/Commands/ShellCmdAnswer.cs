/*
 * Builds the reply to a shell command as a PipeAnswer, written once as UTF-16 bytes during
 * construction. The NwbcDA:ShellCmdResult document names the command and always contains an hr
 * param; an errorDescription param and the extra params from the map are added only when they are
 * not null. Both constructors funnel into InternalCreate, and the shorter one passes no extra
 * params.
 */
using System.Text;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using static dramevel.nw.nwbc.util.win32.Native;
using dramevel.nw.nwbc.desktopagent.utils;
using System.Collections.Generic;


namespace dramevel.nw.nwbc.desktopagent.commands
{
  public class ShellCmdAnswer : PipeAnswer
  {
        public ShellCmdAnswer(string strShellCmdName, HResult hr, string strDescription, Dictionary<string, string> encodedParamMap)
        {
            this.InternalCreate(strShellCmdName, hr, strDescription, encodedParamMap);
        }

        public ShellCmdAnswer(string strShellCmdName, HResult hr, string strDescription)
        {
            this.InternalCreate(strShellCmdName, hr, strDescription, null);
        }


    private void InternalCreate(string strShellCmdName, HResult hr, string strDescription, Dictionary<string, string> encodedParamMap)
    {
      string xml = "";
      xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
      xml += " <NwbcDA:ShellCmdResult name=\"";
      xml += EncodingTools.EncodeForXml(strShellCmdName);
      xml += "\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
      xml += "\t <NwbcDA:params>\n";
      xml += "\t   <NwbcDA:param name=\"hr\">";
      xml += EncodingTools.EncodeForXml(hr);
      xml += "</NwbcDA:param>\n";

      // A null description leaves the element out entirely; an empty string still writes the
      // element.
      if (strDescription != null)
      {
          xml += "\t   <NwbcDA:param name=\"errorDescription\">";
          xml += EncodingTools.EncodeForXml(strDescription);
          xml += "</NwbcDA:param>\n";
      }

      // Only the parameter names are encoded here; each value is inserted as-is, so callers must
      // pass values that are already XML-encoded.
      if (encodedParamMap != null)
      {
        // Params appear in the dictionary's enumeration order, after hr and errorDescription.
        foreach (KeyValuePair<string, string> entry in encodedParamMap)
        {
          string strParamName = entry.Key;
          string strValue = entry.Value;
          xml += "\t   <NwbcDA:param name=\"";
          xml += EncodingTools.EncodeForXml(strParamName);
          xml += "\">";
          xml += strValue;
          xml += "</NwbcDA:param>\n";
        }
      }

      xml += "\t </NwbcDA:params>\n";
      xml += " </NwbcDA:ShellCmdResult>\n";

      byte[] xmlBuffer = System.Text.Encoding.Unicode.GetBytes(xml);

      Write(xmlBuffer, 0, xmlBuffer.Length);
    }

  }
}
