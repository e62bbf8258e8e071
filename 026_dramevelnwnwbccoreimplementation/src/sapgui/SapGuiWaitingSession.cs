using System.Windows.Forms;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.ScreenManager;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.remoting.implementation;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.sapgui_com.api;
using dramevel.nw.nwbc.uiutil.api;
using ISessionListener = dramevel.nw.nwbc.sapgui_com.api.ISessionListener;
using SapguiEnvironment = dramevel.nw.nwbc.sapgui_com.api.SapguiEnvironment;

namespace dramevel.nw.nwbc.core.implementation.sapgui
{
	/// <summary>
	/// Special extension for special waiting (or late) sessions.
	/// </summary>
	internal class SapGuiWaitingSession : SapGuiSessionEx
	{
		/// <summary>
		/// Starts in READ_AVAIL because the backend session arrives later through
		/// OnEventNewBackendSessionReceived, not through a request started here.
		/// </summary>
		public SapGuiWaitingSession(SessionId sessionId, IScreenshotWindow callingWindow, Control parentalControl, ISessionListener listener) : base(sessionId, callingWindow, parentalControl, listener)
		{
			SetState(StateT.READ_AVAIL);
		}

		public int WaitingSessionIndex { get; set; }

		/// <summary>
		/// If SAPGui didn't work out as expected, we might need to remove the session manually.
		/// </summary>
		public void RemoveSession()
		{
			SapguiEnvironment.RemoveSessionFromSessionList(SessionId);
		}

		/// <summary>
		/// The index from the event is stored before navigating, so the navigation code can see
		/// which waiting backend session this is.
		/// </summary>
		public override void OnEventNewBackendSessionReceived(string sessionId, ISapguiEvent msg)
		{
			base.OnEventNewBackendSessionReceived(sessionId, msg);

			UI.Thread.BeginRun(new Task(delegate(TaskState a, object[] b)
			{
				int index;
				msg.GetValue("index", out index);
				WaitingSessionIndex = index;

				// figure out navigation mode
				bool tabInsert = (bool) NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.TABBED_FAVORITE2_CONNECTION, false);
				// Not like reuse in place, but for this one we have our own handling...
				LsapiNavMode navMode = tabInsert ? LsapiNavMode.TabInsert : LsapiNavMode.Overview;

				// Now do the further work, that's especially creation of a new tab, or giving a hit list over existing session
				// Mode and LsapiObject (null) will be used...
				App.Current.NavigationController.NavigateToEmptySapGuiPage(this, navMode);


				if (SessionListener != null)
					SessionListener.OnEventNewBackendSessionReceived(sessionId, msg);
			}));
		}
	}
}
