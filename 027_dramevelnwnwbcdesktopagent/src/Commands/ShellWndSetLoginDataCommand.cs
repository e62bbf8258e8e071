/*
 * Serializes a LoginData object into a ShellWndSetLoginData pipe command. The constructor reads
 * eleven LoginData properties in a fixed order and wraps each one in its own NwbcDA:params block
 * with a single param named after the property. It XML-encodes each value and writes the finished
 * UTF-16 document into the message before returning.
 */
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.httpruntime.login.data;

namespace dramevel.nw.nwbc.desktopagent.commands
{
    public class ShellWndSetLoginDataCommand
        : PipeMessage
    {

        /// <summary>
        /// loginData must not be null. The first property access would throw
        /// NullReferenceException, so construction fails before any bytes are written.
        /// </summary>
        public ShellWndSetLoginDataCommand(LoginData loginData)
        {
            var xml = "";
            xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
            xml += " <NwbcDA:Command name=\"ShellWndSetLoginData\" " +
                "xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";

            // Every property gets a separate params wrapper. Adding a field means adding a whole
            // block in this pattern at the position it should take in the output order.
            xml += "\t <NwbcDA:params>\n";
            // The param names repeat the LoginData property names, including their spelling.
            // Renaming a property in code does not change the wire name unless this string literal
            // is edited too.
            xml += "\t   <NwbcDA:param name=\"RedirectedLoginUrl\">";
            xml += EncodingTools.EncodeForXml(loginData.RedirectedLoginUrl);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"AbapRuntimeVersion\">";
            xml += EncodingTools.EncodeForXml(loginData.AbapRuntimeVersion);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"LoginLanguage\">";
            xml += EncodingTools.EncodeForXml(loginData.LoginLanguage);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"Client\">";
            xml += EncodingTools.EncodeForXml(loginData.Client);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"LoginUser\">";
            xml += EncodingTools.EncodeForXml(loginData.LoginUser);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"ConnectionName\">";
            xml += EncodingTools.EncodeForXml(loginData.ConnectionName);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"Server\">";
            xml += EncodingTools.EncodeForXml(loginData.Server);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"LogonUrl\">";
            xml += EncodingTools.EncodeForXml(loginData.LogonUrl);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"ConnectionUrl\">";
            xml += EncodingTools.EncodeForXml(loginData.ConnectionUrl);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            xml += "\t <NwbcDA:params>\n";
            // These two flags go through the same EncodeForXml call as the strings, so their text
            // form comes from whichever overload matches their type, not from this class.
            xml += "\t   <NwbcDA:param name=\"IsBasicAuthentification\">";
            xml += EncodingTools.EncodeForXml(loginData.IsBasicAuthentification);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            xml += "\t <NwbcDA:params>\n";
            xml += "\t   <NwbcDA:param name=\"IsAccessibilityMode\">";
            xml += EncodingTools.EncodeForXml(loginData.IsAccessibilityMode);
            xml += "</NwbcDA:param>\n";
            xml += "\t </NwbcDA:params>\n";

            xml += " </NwbcDA:Command>\n";

            // The property values are read only once, here in the constructor. Later changes to
            // loginData do not alter the bytes already written.
            var bytes = System.Text.Encoding.Unicode.GetBytes(xml);
            Write(bytes, 0, bytes.Length);
        }

        public sealed override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
        }
    }
}
