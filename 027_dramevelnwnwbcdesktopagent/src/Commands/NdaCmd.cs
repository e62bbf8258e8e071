using System;
using System.Collections.Generic;
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using static dramevel.nw.nwbc.util.win32.Native;

namespace dramevel.nw.nwbc.desktopagent.commands
{
	/// <summary>
	/// A command received over the pipe. Its name is captured while parsing, and its parameters are
	/// read through the base class.
	/// </summary>
	public class NdaCmd : PipeResultMessage
	{
		#region public constants

		public const string NdaCmdCloseAll = "CloseAll";
		public const string NdaCmdCloseWindow = "CloseWnd";
		public const string NdaCmdActivateWindow = "ActivateWnd";
		public const string NdaCmdAddNewTab = "AddNewTab";
		public const string NdaCmdHandleShortcut = "HandleShortcut";
		public const string NdaCmdRefreshJumplist = "RefreshJumplist";
		public const string NdaCmdCloseTab = "CloseTab";
		public const string NdaCmdSelectTab = "SelectTab";
		public const string NdaConnectionEntryCreated = "ConnectionEntryCreated";
		public const string NdaShortcutEntryCreated = "ShortcutEntryCreated";
		public const string NdaConnectionEntryModified = "ConnectionEntryModified";
		public const string NdaShortcutEntryModified = "ShortcutEntryModified";
		#endregion

		/// <summary>
		/// Null until a NwbcDA:Command element has been parsed; a later Command element overwrites
		/// it.
		/// </summary>
		string _cmdName;

		/// <summary>
		/// Get the command name saved while "starting" the xml file
		/// </summary>
		public string GetCmdName()
		{
			return _cmdName;
		}

		/// <summary>
		/// Get the hresult
		/// </summary>
		/// <param name="value">the hresult to initialize</param>
		/// <returns>True if the hresult has been found</returns>
		public bool GetHr(out HResult value)
		{
			value = HResult.NWBC_OK;

			return true;
		}

		public Dictionary<string, string>.Enumerator GetParamEnumerator()
		{
			return this.GetParameterEnumerator();
		}

		#region GetValue-Methods

		/// <summary>
		/// Get parameter with name of type string
		/// </summary>
		/// <param name="strParamName">Parameter name</param>
		/// <param name="value">Return value</param>
		/// <returns>True if the parameter could be found</returns>
		/// <see cref="dramevel.nw.nwbc.desktopagent.utils.UtilTools"/>
		/// <seealso cref="PipeMessage.GetParameterValue(string, out string)"/>
		public bool GetValue(string strParamName, out String value)
		{
			return this.GetParameterValue(strParamName, out value);
		}

		/// <summary>
		/// Get parameter with name of type int
		/// </summary>
		/// <param name="strParamName">Parameter name</param>
		/// <param name="value">Return value</param>
		/// <returns>True if the parameter could be found</returns>
		/// <see cref="PipeMessage.GetParameterValue(string, out int)"/>
		public bool GetValue(string strParamName, out int value)
		{
			return this.GetParameterValue(strParamName, out value);
		}

		/// <summary>
		/// Get parameter with name of type uint
		/// </summary>
		/// <param name="strParamName">Parameter name</param>
		/// <param name="value">Return value</param>
		/// <returns>True if the parameter could be found</returns>
		/// <see cref="PipeMessage.GetParameterValue(string, out uint)"/>
		public bool GetValue(string strParamName, out uint value)
		{
			return this.GetParameterValue(strParamName, out value);
		}

		/// <summary>
		/// Get parameter with name of type double
		/// </summary>
		/// <param name="strParamName">Parameter name</param>
		/// <param name="value">Return value</param>
		/// <returns>True if the parameter could be found</returns>
		/// <see cref="PipeMessage.GetParameterValue(string, out double)"/>
		public bool GetValue(string strParamName, out double value)
		{
			return this.GetParameterValue(strParamName, out value);
		}

		/// <summary>
		/// Get parameter with name of type bool
		/// </summary>
		/// <param name="strParamName">Parameter name</param>
		/// <param name="value">Return value</param>
		/// <returns>True if the parameter could be found</returns>
		/// <see cref="PipeMessage.GetParameterValue(string, out bool)"/>
		public bool GetValue(string strParamName, out bool value)
		{
			return this.GetParameterValue(strParamName, out value);
		}

		/// <summary>
		/// Get parameter with name of type IntPtr
		/// </summary>
		/// <param name="strParamName">Parameter name</param>
		/// <param name="value">Return value</param>
		/// <returns>True if the parameter could be found</returns>
		/// <see cref="PipeMessage.GetParameterValue(string, out IntPtr)"/>
		public bool GetValue(string strParamName, out System.IntPtr value)
		{
			return this.GetParameterValue(strParamName, out value);
		} 
		#endregion

		#region Methods of the base class

		/// <summary>
		/// Saves the command name if found.
		/// </summary>
		/// <seealso cref="PipeResultMessage.StartElement(string, string, string, Dictionary{string, string})"/>
		/// <see cref="PipeMessageParser#ParseEvent"/>
		protected override void StartElement(String namespaceUri, String sName, String qName, Dictionary<String, String> attributes)
		{
			// The base class handles the element first; this override only records the command
			// name.
			base.StartElement(namespaceUri, sName, qName, attributes);

			// The qualified name must match exactly, including the NwbcDA prefix.
			if (qName == "NwbcDA:Command")
			{
				// The indexer throws KeyNotFoundException when the Command element has no name
				// attribute.
				_cmdName = attributes["name"];
			}
		} 
		#endregion

	}
}
