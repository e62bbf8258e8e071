/*
 * Builds the event messages a shell window sends over the named pipe: initialization, process
 * start and end, window creation, activation and closing, and tab changes. Each class is a
 * PipeMessage whose constructor concatenates a UTF-16 XML NwbcDA:Command document, encodes every
 * value with EncodingTools.EncodeForXml, converts the text to bytes and writes them through a
 * sealed Write that only forwards to the base. The command names written here equal constants in
 * ShellCmd, for example ShellWndCreated and ShellCmdWndCreated. The tab commands differ in layout:
 * each of their values sits in its own params block.
 */
using System.Text;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using static dramevel.nw.nwbc.util.win32.Native;
using dramevel.nw.nwbc.desktopagent.utils;


namespace dramevel.nw.nwbc.desktopagent.commands
{
    public class ShellWndInitializedCommand : PipeMessage
	{
		/// <summary>
		/// pipeClientName is written as the param pipeName; the command name ShellInitialized
		/// equals ShellCmd.ShellCmdInitialized.
		/// </summary>
		public ShellWndInitializedCommand(string pipeClientName)
		{
			string xml = "";
			xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
			xml += " <NwbcDA:Command name=\"ShellInitialized\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"pipeName\">";
			xml += EncodingTools.EncodeForXml(pipeClientName);
			xml += "</NwbcDA:param>\n";
			xml += "\t </NwbcDA:params>\n";
			xml += " </NwbcDA:Command>\n";

			// Encoding.Unicode matches the UTF-16 declaration above: each character of the
			// document becomes two bytes, with no byte order mark.
			byte[] xmlBuffer = System.Text.Encoding.Unicode.GetBytes(xml);

			Write(xmlBuffer, 0, xmlBuffer.Length);
		}


        /// <summary>
        /// Sealed so that the call from the constructor cannot be dispatched to an override in a
        /// subclass whose constructor has not yet run.
        /// </summary>
        public sealed override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
        }
	}
	public class ShellWndCreatedCommand : PipeMessage
	{
		/// <summary>
		/// Pairs the window handle with the process id; the id is formatted by the Int32 overload
		/// of EncodeForXml.
		/// </summary>
		public ShellWndCreatedCommand(System.IntPtr wndHandle, System.Int32 curProcId)
		{
			string xml = "";
			xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
			xml += " <NwbcDA:Command name=\"ShellWndCreated\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"wndHandle\">";
			xml += EncodingTools.EncodeForXml(wndHandle);
			xml += "</NwbcDA:param>\n";
			xml += "\t   <NwbcDA:param name=\"processId\">";
			xml += EncodingTools.EncodeForXml(curProcId);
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
	/// Carries only a process id and no window handle; NwbcProcDestroyedCommand below has the same
	/// layout and differs only in its command name.
	/// </summary>
	public class NwbcProcCreatedCommand : PipeMessage
	{
		public NwbcProcCreatedCommand(System.Int32 procId)
		{
			string xml = "";
			xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
			xml += " <NwbcDA:Command name=\"NwbcProcCreated\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"processId\">";
			xml += EncodingTools.EncodeForXml(procId);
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
	/// The name NwbcProcDestroyed equals ShellCmd.ShellCmdProcDestroyed.
	/// </summary>
	public class NwbcProcDestroyedCommand : PipeMessage
	{
		public NwbcProcDestroyedCommand(System.Int32 procId)
		{
			string xml = "";
			xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
			xml += " <NwbcDA:Command name=\"NwbcProcDestroyed\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"processId\">";
			xml += EncodingTools.EncodeForXml(procId);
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
	/// Sends just the handle, under the name that ShellCmd.ShellCmdWndActivated holds.
	/// </summary>
	public class ShellWndActivatedCommand : PipeMessage
	{
		public ShellWndActivatedCommand(System.IntPtr wndHandle)
		{
			string xml = "";
			xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
			xml += " <NwbcDA:Command name=\"ShellWndActivated\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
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
	public class ShellAddTabCommand : PipeMessage
	{
		/// <summary>
		/// The class name says AddTab, but the command name written is ShellTabAdded, equal to
		/// ShellCmd.ShellCmdTabAdded.
		/// </summary>
		public ShellAddTabCommand(System.IntPtr wndHandle, System.String tabId, System.String title, System.Boolean isActive)
		{
			string xml = "";
			xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
			xml += " <NwbcDA:Command name=\"ShellTabAdded\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
			xml += "\t <NwbcDA:params>\n";
			// Unlike the single-block commands, each value here is wrapped in its own
			// NwbcDA:params element, so one command carries four params blocks, one each for the
			// handle, tabId, title and isActive.
			xml += "\t   <NwbcDA:param name=\"wndHandle\">";
			xml += EncodingTools.EncodeForXml(wndHandle);
			xml += "</NwbcDA:param>\n";
			xml += "\t </NwbcDA:params>\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"tabId\">";
			xml += EncodingTools.EncodeForXml(tabId);
			xml += "</NwbcDA:param>\n";
			xml += "\t </NwbcDA:params>\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"title\">";
			xml += EncodingTools.EncodeForXml(title);
			xml += "</NwbcDA:param>\n";
			xml += "\t </NwbcDA:params>\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"isActive\">";
			// isActive goes through the bool overload of EncodeForXml.
			xml += EncodingTools.EncodeForXml(isActive);
			xml += "</NwbcDA:param>\n";
			xml += "\t </NwbcDA:params>\n";
			xml += " </NwbcDA:Command>\n";

			byte[] xmlBuffer = System.Text.Encoding.Unicode.GetBytes(xml);

			// The byte count passed on is twice the string length, because each character becomes
			// two bytes.
			Write(xmlBuffer, 0, xmlBuffer.Length);
		}


        public sealed override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
        }
	}
	public class ShellRemoveTabCommand : PipeMessage
	{
		/// <summary>
		/// Identifies the tab by window handle plus tabId, in two separate params blocks; the name
		/// ShellTabRemoved equals ShellCmd.ShellCmdTabRemoved.
		/// </summary>
		public ShellRemoveTabCommand(System.IntPtr wndHandle, System.String tabId)
		{
			string xml = "";
			xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
			xml += " <NwbcDA:Command name=\"ShellTabRemoved\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"wndHandle\">";
			xml += EncodingTools.EncodeForXml(wndHandle);
			xml += "</NwbcDA:param>\n";
			xml += "\t </NwbcDA:params>\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"tabId\">";
			xml += EncodingTools.EncodeForXml(tabId);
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
	public class ShellSetActiveTabCommand : PipeMessage
	{
		/// <summary>
		/// Takes the same two values as ShellRemoveTabCommand, sent under ShellSetActiveTab.
		/// </summary>
		public ShellSetActiveTabCommand(System.IntPtr wndHandle, System.String tabId)
		{
			string xml = "";
			xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
			xml += " <NwbcDA:Command name=\"ShellSetActiveTab\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"wndHandle\">";
			xml += EncodingTools.EncodeForXml(wndHandle);
			xml += "</NwbcDA:param>\n";
			xml += "\t </NwbcDA:params>\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"tabId\">";
			xml += EncodingTools.EncodeForXml(tabId);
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
	public class ShellTabTitleChangedCommand : PipeMessage
	{
		/// <summary>
		/// Adds the new title to the handle and tabId in three params blocks; unlike
		/// ShellAddTabCommand it carries no isActive flag.
		/// </summary>
		public ShellTabTitleChangedCommand(System.IntPtr wndHandle, System.String tabId, System.String title)
		{
			string xml = "";
			xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
			xml += " <NwbcDA:Command name=\"ShellTabTitleChanged\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"wndHandle\">";
			xml += EncodingTools.EncodeForXml(wndHandle);
			xml += "</NwbcDA:param>\n";
			xml += "\t </NwbcDA:params>\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"tabId\">";
			xml += EncodingTools.EncodeForXml(tabId);
			xml += "</NwbcDA:param>\n";
			xml += "\t </NwbcDA:params>\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"title\">";
			xml += EncodingTools.EncodeForXml(title);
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
	public class ShellWndClosedCommand : PipeMessage
	{
		/// <summary>
		/// Sends only the handle, in one params block, under the name held in
		/// ShellCmd.ShellCmdWndClosed.
		/// </summary>
		public ShellWndClosedCommand(System.IntPtr wndHandle)
		{
			string xml = "";
			xml += "<?xml version=\"1.0\" encoding=\"UTF-16\" ?>\n";
			xml += " <NwbcDA:Command name=\"ShellWndClosed\" xmlns:NwbcDA=\"http://www.w3.org/2001/XMLSchema\">\n";
			xml += "\t <NwbcDA:params>\n";
			xml += "\t   <NwbcDA:param name=\"wndHandle\">";
			xml += EncodingTools.EncodeForXml(wndHandle);
			xml += "</NwbcDA:param>\n";
			xml += "\t </NwbcDA:params>\n";
			xml += " </NwbcDA:Command>\n";

			byte[] xmlBuffer = System.Text.Encoding.Unicode.GetBytes(xml);

			Write(xmlBuffer, 0, xmlBuffer.Length);
		}


        /// <summary>
        /// Sealed so that the constructor's write always reaches PipeMessage.Write directly.
        /// </summary>
        public sealed override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
        }
	}
}
