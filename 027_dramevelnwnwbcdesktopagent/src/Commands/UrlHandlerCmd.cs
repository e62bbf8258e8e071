/*
 * Extends ShellCmd with the four command-name strings of the URL handler messages; the message
 * classes put these values into the name attribute of their Command element.
 */
using dramevel.nw.nwbc.desktopagent.utils;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.remoting.implementation;

namespace dramevel.nw.nwbc.desktopagent.Commands

{
	public class UrlHandlerCmd : dramevel.nw.nwbc.desktopagent.commands.ShellCmd
	{
		public const string UrlHandlerCmdGetInstanceCount = "UrlHandlerGetInstanceCount";
		public const string UrlHandlerCmdCheckSameConnection = "UrlHandlerCheckSameConnection";
		public const string UrlHandlerCmdGetConnectionForUrl = "UrlHandlerGetConnectionForUrl";
		public const string UrlHandlerCmdHandleShortcut = "UrlHandlerHandleShortcut";
	}
}
