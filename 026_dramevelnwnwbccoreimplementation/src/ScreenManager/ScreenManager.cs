/*
 * Tracks the application's windows as a tree of screens and shows them in a full-screen manager
 * window. Root windows enter through AddRoot and child windows through AddChildWindow. Each window
 * is mapped to a screen in WINDOW_TO_SCREEN, added to ALL_CREATED_SCREENS and linked to its
 * parent. Closing handlers remove them again and prune parents that have nothing left. Screenshot
 * work runs on the UI thread after a delay, and __needRebuildTree holds back tree refreshes until
 * the manager window is open. All state is static and shared, and DoSnapshot and the open command
 * do nothing unless IsActive is true.
 */
#region using nwbc

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.win32;
using dramevel.nw.nwbc.uiutil.api;

#endregion

namespace dramevel.nw.nwbc.core.implementation.ScreenManager
{
	public class ScreenManager
	{
		#region Singleton

		// ReSharper disable once InconsistentNaming
		public static NotifyableBool IsWindowManagerActive = new NotifyableBool();

		const bool SaveHistory = false;
		/// <summary>
		/// Set while a child window is closing, and while the delayed screenshot refresh after
		/// opening is pending; cleared when each finishes.
		/// </summary>
		static bool _ignoreDeactivateOnClosing;

		/// <summary>
		/// Holds the screens created for root and child windows; its CurrentScreen is the root most
		/// recently added or re-added through AddRoot.
		/// </summary>
		static readonly ScreenManagerData.ScreenCollection ALL_CREATED_SCREENS =
			new ScreenManagerData.ScreenCollection();

		static bool __isActive;

		/// <summary>
		/// Holds only windows that have not closed yet. ClearWindowScreenRelationship drops the
		/// entry even when the screen itself is kept because it still has children.
		/// </summary>
		static readonly Dictionary<IScreenshotWindow, ScreenManagerData.Screen> WINDOW_TO_SCREEN =
			new Dictionary<IScreenshotWindow, ScreenManagerData.Screen>();

		static readonly List<ScreenManagerData.Screen> ROOT_SCREENS = new List<ScreenManagerData.Screen>();

		/// <summary>
		/// Set whenever screens are added, or removed while the manager window is closed. Cleared
		/// when opening rebuilds the tree, or when the first snapshot of a new child does.
		/// </summary>
		static bool __needRebuildTree;

		static bool __isWindowOpen;
		/// <summary>
		/// True from the open command until CloseWindow runs.
		/// </summary>
		internal static bool __IsAllowedCaptureScreenshots;

		/// <summary>
		/// Tells OnSmWindow_Closing whether code asked for the close. While it is false, a user's
		/// close is cancelled and the window is only hidden.
		/// </summary>
		static bool _closedOnCommand;
		static ScreenManagerWindow __smWindow;

		public static event EventHandler Closed;
		public static event EventHandler Opened;

		public static bool IsActive
		{
			get { return __isActive; }
			// Turning this off also closes the manager window completely; turning it on does not
			// open it.
			set
			{
				__isActive = value;
				if (!value)
				{
					_closedOnCommand = true;
					CloseWindow(true);
				}
			}
		}

		#endregion

		#region Rootmanagement

		/// <summary>
		/// Handler for root windows. On a real close it drops the window's screen and unsubscribes
		/// itself. When exactly one shell window is counted as open, the manager window is fully
		/// closed. On a cancelled close it only re-activates the manager window 100 ms later.
		/// </summary>
		static void OnRootWindowClosing(object sender, CancelEventArgs e)
		{
			if (!e.Cancel)
			{
				var window = sender as Window;
				if (window == null)
				{
					return;
				}

				if (window is IScreenshotWindow)
				{
					ClearWindowScreenRelationship(window as IScreenshotWindow);
				}

				window.Closing -= new CancelEventHandler(OnRootWindowClosing);

				if (ShellWindow.__openShellWindows.Count == 1)
				{
					_closedOnCommand = true;
					CloseWindow(true);
				}
			}
			else
			{
				// so here the shell got closed without the backend screens having closed.
				// why? cause they are modal, here the focus should go to one of these modal
				// screens. Problem is now that the cleanup of the closing screen fired already
				// and set the focus to the MAIN window ... the code below sets delayed sets the
				// focus to an alive window again.
				UI.Thread.BeginRun((a, b) => SetFocus(), 100, "Delay set focus");
			}
		}

		/// <summary>
		/// Handler for child windows, subscribed in AddChildWindow.
		/// </summary>
		static void OnWindowClosing(object sender, CancelEventArgs e)
		{
			if (sender == null)
			{
				return;
			}

			_ignoreDeactivateOnClosing = true;

			if (!e.Cancel)
			{
				((IScreenshotWindow) sender).Closing -= OnWindowClosing;
				// The closing screenshot must be taken before the next call, because it looks the
				// screen up in WINDOW_TO_SCREEN and the next call removes that entry.
				DoScreenshotOnClosing(sender as IScreenshotWindow);
				ClearWindowScreenRelationship(sender as IScreenshotWindow);
			}

			if ((sender is ShellWindow) && (ShellWindow.__openShellWindows.Count == 1))
			{
				_closedOnCommand = true;
				CloseWindow(true);
			}

			// The re-activation is delayed so the manager window comes back to the front after the
			// closing window's own focus handling.
			if ((__smWindow != null) && __isWindowOpen)
			{
				UI.Thread.BeginRun((a, b) => SetFocus(), 100, "Delay set focus and activate");
			}
			_ignoreDeactivateOnClosing = false;
		}

		static void DoScreenshotOnClosing(IScreenshotWindow window)
		{
			if (WINDOW_TO_SCREEN.ContainsKey(window))
			{
				var screen = WINDOW_TO_SCREEN[window];
				// A closing screenshot is taken only if the screen has none yet.
				if ((screen.CurrentScreenshot == null) && __isActive)
				{
					screen.CreateScreenshotOnClosing();
				}
			}
		}

		/// <summary>
		/// A new window gets a screen that becomes current and a root, and its closing is watched.
		/// A known window only becomes current again and is re-added to the roots if it is missing.
		/// If it is already current, the method returns before flagging a rebuild.
		/// </summary>
		internal static void AddRoot(IScreenshotWindow window)
		{
			if (!WINDOW_TO_SCREEN.ContainsKey(window))
			{
				var screen = new ScreenManagerData.Screen();
				screen.CorrespondingWindow = window;

				ALL_CREATED_SCREENS.CurrentScreen = screen;
				ALL_CREATED_SCREENS.Add(screen);
				WINDOW_TO_SCREEN.Add(window, screen);

				window.Closing += OnRootWindowClosing;
				ROOT_SCREENS.Add(screen);
			}
			else
			{
				if (WINDOW_TO_SCREEN[window] == ALL_CREATED_SCREENS.CurrentScreen)
				{
					return;
				}
				ALL_CREATED_SCREENS.CurrentScreen = WINDOW_TO_SCREEN[window];
				if (!ROOT_SCREENS.Contains(WINDOW_TO_SCREEN[window]))
				{
					ROOT_SCREENS.Add(WINDOW_TO_SCREEN[window]);
				}
			}
			__needRebuildTree = true;
		}

		#endregion

		#region Windowmanagement

		/// <summary>
		/// Ignored when either window is null, the parent is unknown or the child is already
		/// mapped. The link is kept both ways, through screen.Parent and the parent's
		/// Relationships. When the manager is open, the snapshot is passed isNew true, so it also
		/// applies any pending tree rebuild.
		/// </summary>
		internal static void AddChildWindow(IScreenshotWindow child, IScreenshotWindow parent)
		{
			if (parent == null || child == null || !WINDOW_TO_SCREEN.ContainsKey(parent))
			{
				return;
			}
			var parentScreen = WINDOW_TO_SCREEN[parent];

			if (WINDOW_TO_SCREEN.ContainsKey(child))
			{
				return;
			}

			var screen = new ScreenManagerData.Screen();
			screen.CorrespondingWindow = child;
			screen.Parent = parentScreen;

			ALL_CREATED_SCREENS.Add(screen);
			WINDOW_TO_SCREEN.Add(child, screen);
			parentScreen.Relationships.Add(new ScreenManagerData.ChildRelationship(screen));

			child.Closing += OnWindowClosing;

			if (__isWindowOpen)
			{
				DoSnapshot(child, true, 500);
			}
			__needRebuildTree = true;
		}

		/// <summary>
		/// After unlinking, the parent stays if it still has children, is Alive or is the current
		/// screen. Otherwise it is removed and disposed, and the check repeats upward. For example,
		/// if child C closes under a dead parent B below root A, B is removed and then A is
		/// checked.
		/// </summary>
		static void RemoveParent(ScreenManagerData.Screen child, ScreenManagerData.Screen parent)
		{
			ScreenManagerData.RelationshipHelper.RemoveParentChildRelationship(child, parent);
			if (parent.HasScreenChildren || (parent.State == ScreenManagerData.Screen.ScreenState.Alive) ||
			    (parent.State == ScreenManagerData.Screen.ScreenState.Alive) || (parent == ALL_CREATED_SCREENS.CurrentScreen))
			{
				return;
			}

			if (ALL_CREATED_SCREENS.Contains(parent))
			{
				ALL_CREATED_SCREENS.Remove(parent);
			}

			if (parent.Parent != null)
			{
				RemoveParent(parent, parent.Parent);
			}

			parent.Dispose();
		}

		/// <summary>
		/// A screen that still has children stays in the collection with its window set to null. It
		/// remains until RemoveParent finds it can go.
		/// </summary>
		internal static void ClearWindowScreenRelationship(IScreenshotWindow window)
		{
			if (WINDOW_TO_SCREEN.ContainsKey(window))
			{
				var screen = WINDOW_TO_SCREEN[window];
				WINDOW_TO_SCREEN.Remove(window);
				var removeScreen = false;
				if (!screen.HasScreenChildren)
				{
					ALL_CREATED_SCREENS.Remove(screen);
					if (screen.Parent != null)
					{
						RemoveParent(screen, screen.Parent);
					}

					screen.Dispose();
					removeScreen = true;
				}

				if (removeScreen)
				{
					// The tree is refreshed at once only while it is visible; otherwise the
					// refresh is deferred to the next open.
					if (__isWindowOpen)
					{
						ALL_CREATED_SCREENS.OnScreenCollectionChanged();
					}
					else
					{
						__needRebuildTree = true;
					}
				}
				screen.CorrespondingWindow = null;
			}
		}

		/// <summary>
		/// Marks the screen dirty. Capture happens only while the manager is open, after delay
		/// milliseconds.
		/// </summary>
		internal static void DoSnapshot(IScreenshotWindow window, bool isNew, int delay)
		{
			// create a work item for the thread ...
			if (__isActive && WINDOW_TO_SCREEN.ContainsKey(window))
			{
				var screen = WINDOW_TO_SCREEN[window];
				screen.IsDirty = true;

				// UPDATE: now the work is moved to the UI Thread, that's the better way to do
				// the stuff and synch it with the normal flow. So the delay-off the window, after creation
				// etc.
				if (__isWindowOpen)
				{
					UI.Thread.BeginRun(
						(a, b) =>
						{
							// The window may have closed during the delay, so it is looked up
							// again.
							if (!WINDOW_TO_SCREEN.ContainsKey(window))
							{
								return;
							}

							var screenToSnap = WINDOW_TO_SCREEN[window];
							screenToSnap.MakeScreenShot(!isNew);
							if (isNew && __needRebuildTree && __isWindowOpen)
							{
								ALL_CREATED_SCREENS.OnScreenCollectionChanged();
								__needRebuildTree = false;
							}
						}, delay);
				}
			}
		}

		#endregion

		#region UI

		internal static void OpenWindowManager()
		{
			OnOpenWindowManagerCommandExecuted(null, null);
		}

		/// <summary>
		/// Only screens that EnsureCompletelyVisible accepts are re-captured, but every screen's
		/// title is updated.
		/// </summary>
		internal static void UpdateScreenshots(bool force)
		{
			foreach (var screen in ALL_CREATED_SCREENS)
			{
				var screenToUpdate = screen;
				// test that the screen is visible on the screen, important for not rendering the
				// screens in BIG asbolute coordinates, if Window is not visible, the coords are 
				// kind-of random. So ensure that here to get it right.
				if (screenToUpdate.EnsureCompletelyVisible())
				{
					screenToUpdate.UpdateExistent(force);
					if (screenToUpdate.IsStateChanged)
					{
						screenToUpdate.ExitIconicCapturing();
					}
				}
				screen.UpdateTitle();
			}
		}

		/// <summary>
		/// Toggles the manager window. The endless loop runs one pass, and each branch ends it with
		/// break. If the window is closed, it schedules a full screenshot refresh and opens;
		/// otherwise it moves the screens back and hides.
		/// </summary>
		static void OnOpenWindowManagerCommandExecuted(object sender, EventArgs e)
		{
			if (__isActive)
			{
				for(; ; )
				{
					if (!__isWindowOpen)
					{
						_ignoreDeactivateOnClosing = true;
						__IsAllowedCaptureScreenshots = true;
						// we do them in a task on the dispatchter, cause it seems we have
						// performance issues with as many as 35 Screens, so run that async:

						const int delay = 100;
						UI.Thread.BeginRun(
							(a, b) =>
							{
								UpdateScreenshots(true);
								_ignoreDeactivateOnClosing = false;
						}, delay, "Delay update Windows (delay:" + delay + ")");

						// The rebuild happens before OpenWindow, so the tree is current when
						// shown.
						if (__needRebuildTree)
						{
							ALL_CREATED_SCREENS.OnScreenCollectionChanged();
							__needRebuildTree = false;
						}
						OpenWindow();
						break;
					}

					foreach (var screen in ALL_CREATED_SCREENS)
					{
						screen.PutToPreviousPosition();
					}

					_closedOnCommand = true;
					CloseWindow(false);
					break;
				}
			}
		}

		/// <summary>
		/// A complete close detaches the handlers so OnSmWindow_Closing cannot cancel it, closes
		/// the window and drops the instance; it does not raise Closed. A non-complete close hides
		/// the window for reuse and raises Closed, and returns early if nothing is open.
		/// </summary>
		internal static void CloseWindow(bool complete)
		{
			if (!__isWindowOpen && !complete)
			{
				return;
			}

			if (complete && __smWindow != null)
			{
				__smWindow.Closing -= OnSmWindow_Closing;
				__smWindow.Deactivated -= OnSmWindowDeactivated;

				__smWindow.Close();

				__smWindow = null;
				__isWindowOpen = false;
			}
			else if (!complete && __smWindow != null)
			{
				__smWindow.HideWindow(false);
				__isWindowOpen = false;

				Closed?.Invoke(null, new EventArgs());
			}
			__IsAllowedCaptureScreenshots = false;
		}

		#endregion

		#region Properties

		public static bool IsWindowManagerOpen
		{
			get { return __isWindowOpen; }
		}

		public static ScreenManagerData.ScreenCollection AllScreens
		{
			get { return ALL_CREATED_SCREENS; }
		}

		#endregion

		#region helper

		/// <summary>
		/// Creates the window on first use and shows it if hidden. An exception is logged, and if
		/// it happens before the flag is set, __isWindowOpen stays false.
		/// </summary>
		static void OpenWindow()
		{
			try
			{
				_closedOnCommand = false;
				if (__isWindowOpen)
				{
					return;
				}
				if (__smWindow == null)
				{
					__smWindow = new ScreenManagerWindow();
					__smWindow.Closing += OnSmWindow_Closing;
					__smWindow.Deactivated += OnSmWindowDeactivated;
					__smWindow.ShowWindow(true);
				}

				if (!__smWindow.IsVisible)
				{
					__smWindow.ShowWindow(true);
				}
				__isWindowOpen = true;
				Opened?.Invoke(null, new EventArgs());
			}
			catch (Exception ex)
			{
				Log.LogException(ex, "Try Open WindowManager");
			}
		}

		static void OnSmWindowDeactivated(object sender, EventArgs e)
		{
		}

		/// <summary>
		/// A close the user starts is turned into a hide, so the instance survives for the next
		/// open.
		/// </summary>
		static void OnSmWindow_Closing(object sender, CancelEventArgs e)
		{
			if (!_closedOnCommand)
			{
				e.Cancel = true;
				CloseWindow(false);
			}
		}

		// ReSharper disable once UnusedMember.Global
		public static void SetFocus()
		{
			if ((__smWindow != null) && __isWindowOpen)
			{
				__smWindow.Activate();
			}
		}

		#endregion
	}
}
