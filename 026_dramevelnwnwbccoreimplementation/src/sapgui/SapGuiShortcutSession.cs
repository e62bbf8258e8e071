using System.Windows.Forms;
using dramevel.nw.nwbc.core.implementation.ScreenManager;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.remoting.implementation;
using dramevel.nw.nwbc.sapgui_com.api;
using ISessionListener = dramevel.nw.nwbc.sapgui_com.api.ISessionListener;
using SapguiEnvironment = dramevel.nw.nwbc.sapgui_com.api.SapguiEnvironment;

namespace dramevel.nw.nwbc.core.implementation.sapgui
{
	/// <summary>
	/// During BICSSO use case, we want to avoid the 'regular' SAP shortcut-dialog asking to select a user.
	/// Upon return from SSO (new GUI window opened), use this and do not use a real shortcut to complete login.
	/// </summary>
	internal partial class SapGuiShortcutSession : SapGuiSessionEx
	{
		/// <summary>
		/// Starts in READ_AVAIL because no login request runs through this session; the shortcut
		/// completes the login.
		/// </summary>
		public SapGuiShortcutSession(SessionId sessionId, IScreenshotWindow callingWindow, Control parentalControl, ISessionListener listener) : base(sessionId, callingWindow, parentalControl, listener)
		{
			SetState(StateT.READ_AVAIL);
		}

		public string SapShortcutPath { get; set; }

		/// <summary>
		/// If SAPGui didn't work out as expected, we might need to remove the session manually.
		/// </summary>
		public void RemoveSession()
		{
			// Only removes the entry from the session list; no destroy is sent to SAP GUI.
			SapguiEnvironment.RemoveSessionFromSessionList(SessionId);
		}
		
		public SapShortcut Shortcut { get; set; }

	}
}
