/*
 * Builds the commands sent over the named pipe, one PipeMessage subclass per command, each of
 * which writes its whole content once in its constructor. Every constructor concatenates a UTF-16
 * XML document whose NwbcDA:Command root carries the command name in its name attribute, then adds
 * one NwbcDA:param per value after passing the value through EncodingTools.EncodeForXml. It turns
 * the text into bytes and hands them to Write. Each class seals Write, so the Write call made from
 * its own constructor cannot be redirected to an override in a further subclass.
 */
using System;
using System.Text;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using static dramevel.nw.nwbc.util.win32.Native;
using dramevel.nw.nwbc.desktopagent.utils;


namespace dramevel.nw.nwbc.desktopagent.commands
{
    /// <summary>
    /// Carries only the window handle, under the command name AddNewTab.
    /// </summary>
    public class NdaAddNewTabCommand : PipeMessage
	{
		public NdaAddNewTabCommand(System.IntPtr wndHandle)
		{
			string xml = "";
			// The declaration names UTF-16, which matches Encoding.Unicode used below; if one
			// changes without the other, the declaration no longer describes the bytes that are
			// written.
			xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
			xml += " <NwbcDA:Command name=\"AddNewTab\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"wndHandle\">";
			// The overload is chosen by the static type, so the handle goes through the IntPtr
			// version of EncodeForXml.
			xml += EncodingTools.EncodeForXml(wndHandle);
			xml += "</NwbcDA:param>\n";
			xml += "\t </NwbcDA:params>\n";
			xml += " </NwbcDA:Command>\n";

			// Encoding.Unicode yields two bytes per UTF-16 code unit and no byte order mark, so a
			// 40-character document becomes 80 bytes.
			byte[] xmlBuffer = System.Text.Encoding.Unicode.GetBytes(xml);

			// The count is the byte length, not the string length; the call binds to the sealed
			// override below, which only forwards to PipeMessage.Write.
			Write(xmlBuffer, 0, xmlBuffer.Length);
		}


        /// <summary>
        /// Sealed because the constructor calls it: a virtual call there would reach a subclass
        /// override before that subclass's constructor body had run, and sealing keeps the
        /// constructor's write going straight to the base.
        /// </summary>
        public sealed override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
        }
	}
	public class NdaHandleShortcutCommand : PipeMessage
	{
		/// <summary>
		/// Sends the window handle, the shortcut argument text and the argument type, in that
		/// order, inside a single params block.
		/// </summary>
		public NdaHandleShortcutCommand(System.IntPtr wndHandle, String argument, dramevel.nw.nwbc.remoting.implementation.ArgumentType type)
		{
			string xml = "";
			xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
			xml += " <NwbcDA:Command name=\"HandleShortcut\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"wndHandle\">";
			xml += EncodingTools.EncodeForXml(wndHandle);
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"argument\">";
			xml += EncodingTools.EncodeForXml(argument);
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"type\">";
			// Casting the enum to long sends its numeric value rather than its member name, so
			// renumbering ArgumentType members changes what is written for the same argument.
			xml += EncodingTools.EncodeForXml((long)type);
			xml += "</NwbcDA:param>\n";
			xml += "\t </NwbcDA:params>\n";
			xml += " </NwbcDA:Command>\n";

			byte[] xmlBuffer = System.Text.Encoding.Unicode.GetBytes(xml);

			Write(xmlBuffer, 0, xmlBuffer.Length);
		}


        public sealed override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
        }
	}
	public class NdaRefreshTaskbarJumplistCommand : PipeMessage
	{
		public NdaRefreshTaskbarJumplistCommand(System.IntPtr wndHandle)
		{
			string xml = "";
			xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
			// What goes over the pipe is the name attribute RefreshJumplist, not the class name;
			// renaming the class leaves the message unchanged.
			xml += " <NwbcDA:Command name=\"RefreshJumplist\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"wndHandle\">";
			xml += EncodingTools.EncodeForXml(wndHandle);
			xml += "</NwbcDA:param>\n";
			xml += "\t </NwbcDA:params>\n";
			xml += " </NwbcDA:Command>\n";

			byte[] xmlBuffer = System.Text.Encoding.Unicode.GetBytes(xml);

			Write(xmlBuffer, 0, xmlBuffer.Length);
		}


        public sealed override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
        }
	}
	/// <summary>
	/// Same layout as NdaAddNewTabCommand; only the command name ActivateWnd differs.
	/// </summary>
	public class NdaActivateWndCommand : PipeMessage
	{
		public NdaActivateWndCommand(System.IntPtr wndHandle)
		{
			string xml = "";
			xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
			xml += " <NwbcDA:Command name=\"ActivateWnd\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"wndHandle\">";
			xml += EncodingTools.EncodeForXml(wndHandle);
			xml += "</NwbcDA:param>\n";
			xml += "\t </NwbcDA:params>\n";
			xml += " </NwbcDA:Command>\n";

			byte[] xmlBuffer = System.Text.Encoding.Unicode.GetBytes(xml);

			Write(xmlBuffer, 0, xmlBuffer.Length);
		}


        public sealed override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
        }
	}
	/// <summary>
	/// Same layout as NdaAddNewTabCommand, sent under the command name CloseWnd.
	/// </summary>
	public class NdaCloseWndCommand : PipeMessage
	{
		public NdaCloseWndCommand(System.IntPtr wndHandle)
		{
			string xml = "";
			xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
			xml += " <NwbcDA:Command name=\"CloseWnd\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"wndHandle\">";
			xml += EncodingTools.EncodeForXml(wndHandle);
			xml += "</NwbcDA:param>\n";
			xml += "\t </NwbcDA:params>\n";
			xml += " </NwbcDA:Command>\n";

			byte[] xmlBuffer = System.Text.Encoding.Unicode.GetBytes(xml);

			Write(xmlBuffer, 0, xmlBuffer.Length);
		}


        public sealed override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
        }
	}
	public class NdaConnectionEntryCreated : PipeMessage
	{
		/// <summary>
		/// The XML names differ from the argument names: result is written as ReturnValue,
		/// appserver as Server, instanceNumber as Database, sysId as MSSysName and router as
		/// Router, while landscapeModified and description go out as LandscapeModified and
		/// Description.
		/// </summary>
		public NdaConnectionEntryCreated( System.Boolean result, System.Boolean landscapeModified, System.String description, System.String appserver, System.String instanceNumber, System.String sysId, System.String router)
		{
			string xml = "";
			xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
			xml += " <NwbcDA:Command name=\"ConnectionEntryCreated\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"ReturnValue\">";
			xml += EncodingTools.EncodeForXml(result);
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"LandscapeModified\">";
			xml += EncodingTools.EncodeForXml(landscapeModified);
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"EntryKey\">";
			// Every param that has no matching constructor argument, starting with EntryKey, is
			// still written, with an empty string passed through EncodeForXml, so each call emits
			// the same list of elements in the same order.
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"Router\">";
			xml += EncodingTools.EncodeForXml(router);
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"Router2\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"RouterChoice\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"Server\">";
			xml += EncodingTools.EncodeForXml(appserver);
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"Database\">";
			// instanceNumber lands in the element named Database, not in one named for an
			// instance.
			xml += EncodingTools.EncodeForXml(instanceNumber);
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"System\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"Description\">";
			xml += EncodingTools.EncodeForXml(description);
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"Address\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"MSSysName\">";
			xml += EncodingTools.EncodeForXml(sysId);
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"MSSrvName\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"MSSrvPort\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"SessManKey\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"SncName\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"SncChoice\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"SncNoSSO\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"Codepage\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"CodepageIndex\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"Origin\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"LowSpeedConnection\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"Utf8Off\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"EncodingID\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"ShortcutType\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"ShortcutString\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"ShortcutTo\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"ShortcutBy\">";
			xml += EncodingTools.EncodeForXml("");
			xml += "</NwbcDA:param>\n";
			xml += "\t </NwbcDA:params>\n";
			xml += " </NwbcDA:Command>\n";

			// The whole document, including the long run of filler params, is built as one string
			// before any byte reaches Write.
			byte[] xmlBuffer = System.Text.Encoding.Unicode.GetBytes(xml);

			Write(xmlBuffer, 0, xmlBuffer.Length);
		}


        public sealed override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
        }
	}
}
