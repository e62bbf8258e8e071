using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Threading;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.ScreenManager;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.remoting.implementation;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.sapgui_com.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.win32;
using dramevel.nw.nwbc.pipelib.NamedPipes.Utils;
using ISessionListener = dramevel.nw.nwbc.sapgui_com.api.ISessionListener;
using SapguiSession = dramevel.nw.nwbc.sapgui_com.api.SapguiSession;

namespace dramevel.nw.nwbc.core.implementation.sapgui
{
	/// <summary>
	/// Extended SapGuiSession to be used with SapGuiController. As everything belongs to a WPF Window, add Window
	/// and also UiHost. As we are participating in tabbed browsing, it has obviously around a TabModel.
	/// <p>
	/// This class is not intended to be used directly by a consumer, use SapGuiController.CreateSession.
	/// </p>
	/// </summary>
	internal class SapGuiSessionEx : SapguiSession, IScreenshotWindow
	{
		// Instance is either shown within Controller/UIHost (Tabbed or classic way) in a parent/controller window or as standalone windows
		// NOT BOTH, that's why we can work in this way (Host, CallingWindow by request, base window by request)
		private readonly IScreenshotWindow _callingWindow;
		private readonly Control _parentalControl;

		/// <summary>
		/// Not null when you use SapGuiController as listener, e.g. to forward messages to it.
		/// </summary>
		protected readonly ISessionListener SessionListener;

		/// <summary>
		/// Helps to detect loops in case the AS ABAP session does not react on the send SHIFT+F3.
		/// </summary>
		private int _fallbackCounter;

		/// <summary>
		/// A null sessionId gives the base an empty id string while SessionIdObject stays null, so
		/// lookups by SessionIdObject then find nothing.
		/// </summary>
		public SapGuiSessionEx(SessionId sessionId, IScreenshotWindow callingWindow, Control parentalControl, ISessionListener listener) : base(sessionId == null ? "" : sessionId.ToString())
		{
			SessionListener = listener;
			SessionIdObject = sessionId;
			_callingWindow = callingWindow;
			_parentalControl = parentalControl;
		}

		/// <summary>
		/// If true, we have a SAP GUI connection and don't have to fallback to SHIFT + F3
		/// </summary>
		public bool IsSapGuiConnection { get; set; }

		/// <summary>
		/// Capture hotkeys from key pad
		/// </summary>
		public override void OnEventSessionCreated(string sessionId, ISapguiEvent msg, IntPtr hWndMainFrame)
		{
			base.OnEventSessionCreated(sessionId, msg, hWndMainFrame);

			UI.Thread.BeginRun(new Task( delegate(TaskState a, Object[] b)
			{
				if (SapguiEnvironment.NeedToStartTransaction(sessionId))
					SapguiEnvironment.TryToNavigateInNewBackendSession(sessionId);

				SubscribeToHotkeys();

				// See ScreenManager comment
				if (_callingWindow != null)
					ScreenManager.ScreenManager.AddChildWindow(this, _callingWindow);

				// pass back to (SAPGui) controller...
				if (SessionListener != null)
					SessionListener.OnEventSessionCreated(sessionId, msg, hWndMainFrame);
			}));
		}

		public override void OnEventSessionCreatedFailed(string sessionId, ISapguiEvent msg, IntPtr hWndMainFrame, HRESULT.T hr)
		{
			base.OnEventSessionCreatedFailed(sessionId, msg, hWndMainFrame, hr);
			UI.Thread.BeginRun(new Task(delegate(TaskState a, Object[] b)
			{
				if (SessionListener != null)
					SessionListener.OnEventSessionCreatedFailed(sessionId, msg, hWndMainFrame, hr);
			}));
		}

		/// <summary>
		/// The Current* values and State are read before the base call because the base updates
		/// them; comparing old and new is how leaving a transaction and a Shift-F3 loop are
		/// detected.
		/// </summary>
		public override void OnEventRequestEnded(string sessionId, ISapguiEvent msg)
		{
			string lastTransaction = CurrentTransaction;
			string lastProgram = CurrentProgram;
			int lastScreenNo = CurrentScreenNo;
			string lastHost = CurrentHost;
			string lastClient = CurrentClient;
			StateT oldState = State;

			base.OnEventRequestEnded(sessionId, msg);

			string newCurrentTransaction = CurrentTransaction;
			string newCurrentProgram = CurrentProgram;
			int newCurrentScreenNo = CurrentScreenNo;
			SessionMessage e = CurrentSessionMessage;

			string lastSessionMessageString = string.Empty;

			if (e != null)
			{
				lastSessionMessageString = e.Message;
			}

			// Read here, on the event thread, so the UI-thread task works from one snapshot of
			// config and pin state taken with the transaction values.
			bool closeGuiTabs = !(bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.KEEP_SAPGUI_TAB_ON_TRANSACTION_EXIT, false);

			bool isPinned = false;
			TabModel tab = ModelConversionExtensions.FetchTab(SessionIdObject);
			if (tab != null)
			{
				isPinned = tab.IsPinned;
			}

			UI.Thread.BeginRun( new Task( delegate(TaskState a, Object[] b)
			{
				// Check for default transaction and possibly invalid backend session
				if ((newCurrentTransaction == "S000") 
					&& newCurrentProgram == "SAPMSYST"
					&& (newCurrentScreenNo == 0x28)
					&& BasicExtensionMethods.IsSet(lastTransaction)
					&& (lastTransaction != "S000")
					&& closeGuiTabs
					&& (isPinned == false)
					&& string.IsNullOrEmpty(lastSessionMessageString))
				{
					// valid session is in cache?
					if (AddSessionToCacheIfNecessary())
					{
						Log<Ambits.SapGui>.Debug("User left transaction ", lastTransaction, " to ", CurrentTransaction, " => session is cached");

						// Set closed
						UI.Thread.BeginRun(new Task(delegate (TaskState c, Object[] d)
						{
							// pass back to (SAPGui) controller...
							if (SessionListener != null)
								SessionListener.OnEventSessionDestroyed(sessionId, HRESULT.T.S_OK);

							PostMortemCleanup();
						}));
					}
					else
					{
						Log<Ambits.SapGui>.Debug("User left transaction ", lastTransaction, " to ", CurrentTransaction, " => close session");
						SapguiEnvironment.DestroySession(sessionId);
					}
					
					// Returning here skips the back-key handling and the OnEventRequestEnded
					// forward; the listener learns of the end through the destroy or cache path
					// instead.
					return;
				}

				// Special handling in case of modal dialogs
				// Modal dialogs do not stop sending SHIFT+F3 until they are closed
				if (State == StateT.BACK_KEY_PENDING && oldState == StateT.BACK_KEY_PENDING)
				{
					if (IsModal)
					{
						Log<Ambits.SapGui>.Debug("In case of modal dialogs we stop sending Shift-F3");
						SetState(StateT.RESPONSE_PROCESSED);
					}
					else
					{
						// Without a SAP GUI connection the identity check runs at once; with one,
						// up to five more Shift-F3 are sent first. The counter is never reset, so
						// it counts over the whole life of the session.
						if (!IsSapGuiConnection || _fallbackCounter >= 5)
						{
							// We are on the same transaction => yes we are back in the same transaction presumably invalid:
							// => close session if we ware are not on the same Transaction,Program, Screen, Host and Client.
							if (lastScreenNo == CurrentScreenNo && lastProgram == CurrentProgram &&
							    lastHost == CurrentHost && lastClient == CurrentClient)
							{
								Log<Ambits.SapGui>.Warn(
									"No change of state after Shift-F3 (key not handled/disabled) => destroy session to avoid endless loop");
								SapguiEnvironment.DestroySession(sessionId);

								// pass back to (SAPGui) controller...
								if (SessionListener != null)
									SessionListener.OnEventRequestEnded(sessionId, msg);
								// The listener was already told above, so return to avoid a second
								// OnEventRequestEnded.
								return;
							}
						}

						Log<Ambits.SapGui>.Debug("Most likely we are back in a caller transaction => next Shift-F3");
						SapguiEnvironment.SendBackKeys(sessionId);

						_fallbackCounter++;
					}
				}

				// pass back to (SAPGui) controller...
				if (SessionListener != null)
					SessionListener.OnEventRequestEnded(sessionId, msg);
			}));
		}

		public override void OnEventRequestStarted(string sessionId, ISapguiEvent msg)
		{
			base.OnEventRequestStarted(sessionId, msg);

			UI.Thread.BeginRun(new Task(delegate (TaskState a, Object[] b)
			{
				// pass back to (SAPGui) controller...
				if (SessionListener != null)
					SessionListener.OnEventRequestStarted(sessionId, msg);
			}));
		}

		public override void OnEventSubscribedHotkeyPressed(string sessionId, ISapguiEvent msg)
		{
			base.OnEventSubscribedHotkeyPressed(sessionId, msg);

			UI.Thread.BeginRun(new Task(delegate(TaskState a, Object[] b)
			{
				uint keyCode;
				msg.GetValue("keyCode", out keyCode);

				bool altPressed;
				msg.GetValue("altPressed", out altPressed);

				bool ctrlPressed;
				msg.GetValue("ctrlPressed", out ctrlPressed);

				bool shiftPressed;
				msg.GetValue("shiftPressed", out shiftPressed);

				Log<Ambits.SapGui>.Debug("Subscribed hotkey was pressed: code:", keyCode,
					", alt:", altPressed,
					", ctrl:", ctrlPressed,
					", shift:", shiftPressed );

				ModifierKeys modifierKeys = ModifierKeys.None;
				if (altPressed) modifierKeys |= ModifierKeys.Alt;
				if (ctrlPressed) modifierKeys |= ModifierKeys.Control;
				if (shiftPressed) modifierKeys |= ModifierKeys.Shift;

				// Rebuilds the WPF gesture from the virtual key and flags that SubscribeToHotkeys
				// registered, so the same command lookup runs as for keys pressed in the client.
				var k = new KeyGesture(KeyInterop.KeyFromVirtualKey((int) keyCode), modifierKeys);

				// look up and execute the command for that gesture
				NWBCCommands.FindAndExecuteCommand(k);


				// forward to UI
				if (SessionListener != null)
					SessionListener.OnEventSubscribedHotkeyPressed(sessionId, msg);
			}));
		}

		public override void OnEventTabOut(string sessionId, ISapguiEvent msg)
		{
			base.OnEventTabOut(sessionId, msg);

			UI.Thread.BeginRun(new Task(delegate (TaskState a, Object[] b)
			{
				if (SessionListener != null)
					SessionListener.OnEventTabOut(sessionId, msg);
			}));
		}

		public override void OnEventModalDeActivated(string sessionId, ISapguiEvent msg)
		{
			base.OnEventModalDeActivated(sessionId, msg);

			UI.Thread.BeginRun(new Task(delegate (TaskState a, Object[] b)
			{
				if (SessionListener != null)
					SessionListener.OnEventModalDeActivated(sessionId, msg);
			}));
		}

		public override void OnEventFKeySent(string sessionId, ISapguiEvent msg)
		{
			base.OnEventFKeySent(sessionId, msg);

			UI.Thread.BeginRun(new Task(delegate (TaskState a, Object[] b)
			{
				if (SessionListener != null)
					SessionListener.OnEventFKeySent(sessionId, msg);
			}));
		}

		public override void OnEventInvokeLSAPI(string sessionId, ISapguiEvent msg)
		{
			base.OnEventInvokeLSAPI(sessionId, msg);

			UI.Thread.BeginRun(new Task(delegate (TaskState a, Object[] b)
			{
				if (SessionListener != null)
					SessionListener.OnEventInvokeLSAPI(sessionId, msg);
			}));
		}

		/// <summary>
		/// Runs synchronously on the calling thread: the map is disposed after this returns, so a
		/// listener must copy anything it needs before returning.
		/// </summary>
		public override void OnEventInvokeLSAPI_Answer(ISapguiEvent @event, ref EncodedParameterMap map)
		{
			base.OnEventInvokeLSAPI_Answer(@event, ref map);
			// We don't do that on the UI thread, as our base method also do not. If this is to be done, it should be done partially copying the data from the 
			// map eagerly because the map will be disposed at the end.

			if (SessionListener != null)
				SessionListener.OnEventInvokeLSAPI_Answer(@event, ref map);
		}

		public override void OnEventSessionDestroyed(string sessionId, HRESULT.T hr)
		{
			base.OnEventSessionDestroyed(sessionId, hr);

			// A failed destroy is not forwarded and Closing is not raised, so the session stays
			// registered with the listener.
			if (!HRESULT.SUCCEEDED(hr))
			{
				return;
			}

			UI.Thread.BeginRun(new Task(delegate(TaskState a, Object[] b)
			{
				// ...pass back to (SAPGui) controller...
				if (SessionListener != null)
					SessionListener.OnEventSessionDestroyed(sessionId, hr);

				PostMortemCleanup();
			}));
		}

		public override void OnEventSetForegroundWindow(string sessionId, ISapguiEvent msg)
		{
			base.OnEventSetForegroundWindow(sessionId, msg);

			UI.Thread.BeginRun(new Task(delegate (TaskState a, Object[] b)
			{
				// pass back to (SAPGui) controller...
				if (SessionListener != null)
					SessionListener.OnEventSetForegroundWindow(sessionId, msg);
			}));
		}

		public override void OnEventUpdateSessionMessage(string sessionId, ISapguiEvent msg)
		{
			base.OnEventUpdateSessionMessage(sessionId, msg);

			UI.Thread.BeginRun(new Task(delegate (TaskState a, Object[] b)
			{
				// pass back to (SAPGui) controller...
				if (SessionListener != null)
					SessionListener.OnEventUpdateSessionMessage(sessionId, msg);
			}));
		}

		public override void OnEventScriptingStateChanged(string sessionId, ISapguiEvent msg)
		{
			base.OnEventScriptingStateChanged(sessionId, msg);

			UI.Thread.BeginRun(new Task(delegate (TaskState a, Object[] b)
			{
				// pass back to (SAPGui) controller...
				if (SessionListener != null)
					SessionListener.OnEventScriptingStateChanged(sessionId, msg);
			}));
		}

		public override void OnShutdown(string sessionId, string reason)
		{
			base.OnShutdown(sessionId, reason);

			UI.Thread.BeginRun(new Task(delegate(TaskState a, Object[] b)
			{
				// pass back to (SAPGui) controller...
				if (SessionListener != null)
					SessionListener.OnShutdown(sessionId, reason);

				PostMortemCleanup();
			}));
		}

		public void CloseWindow()
		{
			SapGuiController.INSTANCE.DestroySession(SessionId);
		}

		public string GetTitle()
		{
			return SapGuiController.INSTANCE.GetFullTitle(CurrentTitlePrefix, CurrentTitle);
		}

		/// <summary>
		/// The current transaction is a good sort criterion for the available windows to select from for desktop search.
		/// </summary>
		public string GetSortCriterium()
		{
			return CurrentTransaction;
		}

		public IntPtr GetHWND()
		{
			return MainFrameWindowHandle;
		}

		public bool IsStandaloneWindow
		{
			get { return (_parentalControl == null); }
		}

		/// <summary>
		/// Handling if restored or something else..
		/// </summary>
		public void ActivateWindow()
		{
			// A minimized window is only restored, not also brought to the foreground; a window
			// that is not minimized is only brought forward.
			if (Native.IsIconic(GetHWND()))
				Native.ShowWindow(GetHWND(), Native.SHOWWINDOW.SW_RESTORE);
			else
				Native.SetForegroundWindow(GetHWND());
		}

		public event CancelEventHandler Closing;
		public event SizeChangedEventHandler SizeChanged;

		public WindowState WindowState
		{
			get { return UiUtil.GetWindowState(GetHWND()); }
			set
			{
				// SW_SHOWNORMAL is the fallback for any value not listed.
				Native.SHOWWINDOW w = Native.SHOWWINDOW.SW_SHOWNORMAL;

				switch (value)
				{
					case WindowState.Maximized:
						w = Native.SHOWWINDOW.SW_MAXIMIZE;
						break;
					case WindowState.Minimized:
						w = Native.SHOWWINDOW.SW_MINIMIZE;
						break;
					case WindowState.Normal:
						w = Native.SHOWWINDOW.SW_SHOWNORMAL;
						break;
				}

				Native.ShowWindow(GetHWND(), w);
			}
		}

		/// <summary>
		/// Raises Closing so IScreenshotWindow consumers drop this window; the event args' Cancel
		/// result is ignored.
		/// </summary>
		private void PostMortemCleanup()
		{
			if (Closing != null)
				Closing(this, new CancelEventArgs());
		}

		private void SubscribeToHotkeys()
		{
			// Array is sized by all filtered commands. A command whose first gesture is not a
			// KeyGesture leaves a null slot, since i still advances. A command with no gestures
			// throws at InputGestures[0].
			var hotKeys = new KeyDef[NWBCCommands.SAPGuiFilteredRegisteredCommands.Count];
			int i = 0;
			foreach (RoutedNwbcUiCommand cmd in NWBCCommands.SAPGuiFilteredRegisteredCommands)
			{
					var curInput = cmd.InputGestures[0];
					if (curInput is KeyGesture)
					{
						KeyGesture kg = curInput as KeyGesture;

						var kc = (uint)KeyInterop.VirtualKeyFromKey(kg.Key);
						bool alt = false;
						bool ctrl = false;
						bool shift = false;
						if ((kg.Modifiers & ModifierKeys.Alt) != 0)
							alt = true;
						if ((kg.Modifiers & ModifierKeys.Control) != 0)
							ctrl = true;
						if ((kg.Modifiers & ModifierKeys.Shift) != 0)
							shift = true;

						hotKeys[i] = new KeyDef(kc, alt, ctrl, shift, cmd.Text);
					}
					i++;
			}

			SubscribeToHotkeys(hotKeys);
		}
	}
}
