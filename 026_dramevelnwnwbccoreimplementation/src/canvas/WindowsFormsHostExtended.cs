/*
 * Hosts a canvas's Windows Forms content in WPF and keeps NWBCFocusManager's mode in step,
 * switching between WinHost when focus is inside and LShape when it leaves. It follows the parent
 * window's activation: on deactivation it saves the focused native window and the mode, and on
 * activation it restores focus in a delayed UI run. Each time the hosted child changes, it finds
 * the root Windows Forms control and installs a new DialogCharMessageFilter. Focus requests branch
 * by canvas type: native focus for SapBrowserCanvas2, SetFocus for SapGuiCanvas, and the adapter's
 * active control for the rest.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Forms.Integration;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Threading;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util.trace;
using Application = System.Windows.Application;
using dramevel.nw.nwbc.browser.external;
using dramevel.nw.nwbc.core.implementation.canvas.browser;
using dramevel.nw.nwbc.core.implementation.canvas.sapgui;
using dramevel.nw.nwbc.core.implementation.FocusHandling;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.sapgui_com.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util.win32;

namespace dramevel.nw.nwbc.core.implementation.canvas
{
	public class WindowsFormsHostExtended : WindowsFormsHost, IKeyboardInputSink
	{
		internal delegate void DispatcherWorkDelegatOneObjArg(System.Windows.Forms.Control control);

		private delegate void FocusWorkDelegatOneArg(System.Windows.Forms.Control control);

		/// <summary>
		/// Parentless ancestor of Child, set by the ChildChanged handler. It stays null until a
		/// child is set, and DialogCharMessageFilter reads it.
		/// </summary>
		internal System.Windows.Forms.Control windowsFormsAdapter;

		private DialogCharMessageFilter messageFilter;

		private ClientControlSite _controlSite;

		private System.Windows.Window _parentWindow;

		private Canvas _canvas;

		/// <summary>
		/// Local copy of the focus mode, starting as LShape. Activation reads it to decide whether
		/// to restore focus.
		/// </summary>
		internal FocusHandlingMode _currentFocusState = FocusHandlingMode.LShape;

		private IntPtr _lastFocusedControl = IntPtr.Zero;

		/// <summary>
		/// Static, so all hosts share it. Holds the GetHashCode of the host that last gained or
		/// lost focus, so on activation only that host refocuses.
		/// </summary>
		internal static int __hashCodeOfLastFocused;

		private IntPtr _corehandle = IntPtr.Zero;

		/// <summary>
		/// Makes sure the ChildChanged handler is added only once, even when ChangeParentWindow
		/// calls BuildWindowCore again.
		/// </summary>
		private bool _childChangedRegistered;

		private const int LTR = 0;

		/// <summary>
		/// Holds 0 for left-to-right or 1 for right-to-left, as set by OnFlowDirectionChange.
		/// </summary>
		private int _currentChildFlowDirection;

		internal Canvas CurrentCanvas => _canvas;

		public IntPtr LastFocusedControl
		{
			get
			{
				return _lastFocusedControl;
			}
			set
			{
				_lastFocusedControl = value;
				App.SendMsgSpyComment("WindowsFormHostExtended.OnParentWindowDeactivated: remember current focus: lastStoredFocus", _lastFocusedControl, 0);
			}
		}

		public WindowsFormsHostExtended(System.Windows.Window parentWindow)
		{
			// With a null parent, no activation tracking is wired and the FlowDirection mapping is
			// left as it is.
			if (parentWindow != null)
			{
				_parentWindow = parentWindow;
				_parentWindow.Activated += OnParentWindowActivated;
				_parentWindow.Deactivated += OnParentWindowDeactivated;
				ReplaceFlowDirectionMapping();
				base.TabIndex = -1;
			}
		}

		internal void ChangeParentWindow(System.Windows.Window parentWindow)
		{
			// The old filter is removed and not replaced here. A new one is installed only when
			// the child next changes.
			System.Windows.Forms.Application.RemoveMessageFilter(messageFilter);
			if (_parentWindow != null)
			{
				_parentWindow.Activated -= OnParentWindowActivated;
				_parentWindow.Deactivated -= OnParentWindowDeactivated;
				_parentWindow = null;
			}
			messageFilter = null;
			_parentWindow = parentWindow;
			// Unlike the constructor, this path needs parentWindow to be non-null.
			_parentWindow.Activated += OnParentWindowActivated;
			_parentWindow.Deactivated += OnParentWindowDeactivated;
			WindowInteropHelper windowInteropHelper = new WindowInteropHelper(parentWindow);
			// FromHwnd returns null while the window has no HwndSource. In that case the window
			// core is not rebuilt.
			HwndSource hwndSource = HwndSource.FromHwnd(windowInteropHelper.Handle);
			if (hwndSource != null)
			{
				HandleRef hwndParent = new HandleRef(hwndSource, hwndSource.Handle);
				BuildWindowCore(hwndParent);
			}
			ReplaceFlowDirectionMapping();
		}

		internal void SetCanvas(Canvas canvas)
		{
			_canvas = canvas;
		}

		internal void NotifyWindowFocused(IntPtr pFocused)
		{
			using (new Footprint())
			{
				// Only a browser canvas whose own native window received focus counts as focus
				// within this host.
				if (CurrentCanvas is SapBrowserCanvas2 && pFocused == CurrentCanvas.GetCanvasHandle())
				{
					NotifyFocusWithinHost();
				}
			}
		}

		private void OnParentWindowDeactivated(object sender, EventArgs e)
		{
			// Saves the mode and the focused native window, so activation can put focus back.
			_currentFocusState = NWBCFocusManager.CurrentFocusHandlingMode;
			LastFocusedControl = Native.GetFocus();
			if (_canvas is SapGuiCanvas)
			{
				(_canvas as SapGuiCanvas).ParentDeactivated();
			}
		}

		private void OnParentWindowActivated(object sender, EventArgs e)
		{
			using (new Footprint())
			{
				CanvasWindow canvasWindow = _parentWindow as CanvasWindow;
				// The && means IsMouseActivated is read only when the mouse is over the host.
				// After a click on the canvas, the click sets focus itself, so the stored window
				// is replaced by IntPtr.Zero.
				bool isMouseActivatedAndClickedOnCanvas = UiUtil.CheckIfMouseInsideNative(this) && canvasWindow.IsMouseActivated;
				IntPtr lastFocusedControl = (isMouseActivatedAndClickedOnCanvas ? IntPtr.Zero : _lastFocusedControl);
				// Cleared now so a later activation cannot restore the same window again.
				_lastFocusedControl = IntPtr.Zero;
				UI.Thread.BeginRun(delegate
				{
					if (_canvas is SapGuiCanvas)
					{
						if (_currentFocusState == FocusHandlingMode.WinHost && !isMouseActivatedAndClickedOnCanvas)
						{
							(_canvas as SapGuiCanvas).ParentActivated(lastFocusedControl);
						}
					}
					else if (_currentFocusState == FocusHandlingMode.WinHost)
					{
						// Several hosts may react to activation. The shared hash lets only the
						// host that last held focus call Focus.
						int hashCode = GetHashCode();
						if (__hashCodeOfLastFocused == hashCode)
						{
							Focus();
						}
					}
				}, 50, "Delay Focus WinHost");
			}
		}

		private void FocusBrowserNative()
		{
			if (CurrentCanvas is SapBrowserCanvas2)
			{
				Native.SetFocus(CurrentCanvas.GetCanvasHandle());
			}
		}

		internal void Focus()
		{
			using (new Footprint())
			{
				App.SendMsgSpyComment("WindowsFormsHostExtended.Focus", IntPtr.Zero, 1);
				// Sets the WinHost mode first. SynchronousFocus, queued below, acts only in that
				// mode.
				NotifyFocusWithinHost();
				if (CurrentCanvas is SapBrowserCanvas2)
				{
					// Both items share Normal priority, so the Windows Forms child is focused
					// first and the browser's native window last.
					Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Normal, new DispatcherWorkDelegatOneObjArg(SynchronousFocus), Child);
					Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Normal, (System.Threading.ThreadStart)delegate
					{
						FocusBrowserNative();
					});
				}
				else
				{
					// For the other canvas types, focus in the remote browser is cleared before
					// the Windows Forms side takes it.
					RemoteBrowserHost.ClearFocus();
					if (_canvas != null && _canvas is SapGuiCanvas)
					{
						System.Windows.Rect lastFocusedPosition = NWBCFocusManager.LastFocusedPosition;
						(_canvas as SapGuiCanvas).SetFocus(FocusAction.FocusToTransaction, explicitFocus: false, lastFocusedPosition);
					}
					else
					{
						FocusInternal();
					}
				}
				App.SendMsgSpyComment("WindowsFormsHostExtended.Focus", IntPtr.Zero, -1);
			}
		}

		protected override HandleRef BuildWindowCore(HandleRef hwndParent)
		{
			HandleRef result = base.BuildWindowCore(hwndParent);
			if (!_childChangedRegistered)
			{
				// Each new child gets a fresh adapter lookup and a new filter. The previous filter
				// is removed first, so each host has at most one filter registered.
				base.ChildChanged += delegate
				{
					if (Child != null)
					{
						windowsFormsAdapter = FindWindowsFormsAdapter(Child);
						if (messageFilter != null)
						{
							System.Windows.Forms.Application.RemoveMessageFilter(messageFilter);
						}
						messageFilter = new DialogCharMessageFilter(this);
						System.Windows.Forms.Application.AddMessageFilter(messageFilter);
					}
				};
				_childChangedRegistered = true;
			}
			// Kept for GetWindowCoreHandle and for logging; it changes on each rebuild.
			_corehandle = result.Handle;
			return result;
		}

		internal IntPtr GetWindowCoreHandle()
		{
			return _corehandle;
		}

		internal IntPtr GetWindowsFormsAdapterHandle()
		{
			if (windowsFormsAdapter == null)
			{
				return IntPtr.Zero;
			}
			// Reading Handle on a control without one makes Windows Forms create it.
			return windowsFormsAdapter.Handle;
		}

		public void InitControlSite()
		{
		}

		public void ClearControlSite()
		{
			if (_controlSite != null)
			{
				_controlSite.Clear();
				_controlSite = null;
			}
		}

		/// <summary>
		/// Switches to LShape and asks the WPF site to move to the next or previous stop. If that
		/// fails, or focus does not land on a WPF Control, the host takes keyboard focus back and
		/// tabs into itself from the opposite end. With atTheEnd it uses First, otherwise Last, so
		/// focus wraps around inside the host.
		/// </summary>
		public void TabOut(bool atTheEnd)
		{
			NWBCFocusManager.ChangeFocushandlingMode(FocusHandlingMode.LShape, "TabOut", this);
			_currentFocusState = FocusHandlingMode.LShape;
			IKeyboardInputSite keyboardInputSite = ((IKeyboardInputSink)this).KeyboardInputSite;
			bool tabbedOut = ((!atTheEnd) ? keyboardInputSite.OnNoMoreTabStops(new TraversalRequest(FocusNavigationDirection.Previous)) : keyboardInputSite.OnNoMoreTabStops(new TraversalRequest(FocusNavigationDirection.Next)));
			if (!tabbedOut || Keyboard.FocusedElement == null || !(Keyboard.FocusedElement is System.Windows.Controls.Control))
			{
				NWBCFocusManager.KeyboardFocus(this);
				TraversalRequest request = new TraversalRequest(atTheEnd ? FocusNavigationDirection.First : FocusNavigationDirection.Last);
				TabInto(request);
			}
		}

		protected override void OnGotFocus(RoutedEventArgs e)
		{
			NWBCFocusManager.ChangeFocushandlingMode(FocusHandlingMode.WinHost, "WinHostGotFocus", this);
			_currentFocusState = FocusHandlingMode.WinHost;
			base.OnGotFocus(e);
		}

		protected override void OnGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
		{
			NWBCFocusManager.ChangeFocushandlingMode(FocusHandlingMode.WinHost, "WinHostGotKeyboardFocus", this);
			_currentFocusState = FocusHandlingMode.WinHost;
			base.OnGotKeyboardFocus(e);
		}

		/// <summary>
		/// When focus comes from a menu, the Windows Forms content is focused directly.
		/// </summary>
		protected override void OnPreviewGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
		{
			if (e.NewFocus == this && (e.OldFocus is System.Windows.Controls.MenuItem || e.OldFocus is System.Windows.Controls.Menu))
			{
				FocusInternal();
			}
		}

		/// <summary>
		/// Does nothing without an adapter. A container with an active control has that control
		/// chain followed; otherwise the container, or a non-container adapter, is focused.
		/// </summary>
		private void FocusInternal()
		{
			if (windowsFormsAdapter == null)
			{
				return;
			}
			ContainerControl containerControl = windowsFormsAdapter as ContainerControl;
			if (containerControl != null)
			{
				if (containerControl.ActiveControl != null)
				{
					FocusActiveControl(containerControl.ActiveControl);
				}
				else
				{
					FocusInternal(containerControl);
				}
			}
			else
			{
				FocusInternal(windowsFormsAdapter);
			}
		}

		/// <summary>
		/// Queued on the WPF dispatcher, so focus is set after the current message has been
		/// handled.
		/// </summary>
		private static void FocusInternal(System.Windows.Forms.Control control)
		{
			Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Normal, new DispatcherWorkDelegatOneObjArg(SynchronousFocus), control);
		}

		/// <summary>
		/// Checked when it runs, not when it is queued, because the mode may have left WinHost
		/// since then. Controls that cannot focus, or already contain focus, are skipped.
		/// </summary>
		private static void SynchronousFocus(System.Windows.Forms.Control control)
		{
			if (NWBCFocusManager.CurrentFocusHandlingMode == FocusHandlingMode.WinHost && control.CanFocus && !control.ContainsFocus)
			{
				control.Focus();
			}
		}

		/// <summary>
		/// Follows ActiveControl down through nested ContainerControls to the first control that is
		/// not a container. For example, form → user control → text box ends at the text box, which
		/// is focused if it can take focus and does not already contain it. A container with no
		/// active control ends the walk with nothing focused.
		/// </summary>
		private static void FocusActiveControl(System.Windows.Forms.Control control)
		{
			System.Windows.Forms.Control current = control;
			while (current != null)
			{
				ContainerControl containerControl = current as ContainerControl;
				if (containerControl == null)
				{
					if (current.CanFocus && !current.ContainsFocus)
					{
						FocusInternal(current);
						break;
					}
					bool containsFocus = current.ContainsFocus;
					break;
				}
				current = containerControl.ActiveControl;
			}
		}

		private System.Windows.Forms.Control FindWindowsFormsAdapter(System.Windows.Forms.Control control)
		{
			// Walks up Parent links and returns the top control. A null input is the only case
			// that gives null.
			for (System.Windows.Forms.Control current = control; current != null; current = current.Parent)
			{
				if (current.Parent == null)
				{
					return current;
				}
			}
			return null;
		}

		internal void NotifyFocusWithinHost()
		{
			Log.Verbose("NotifyFocusWithinHost ", Native.DescribeWindow(_corehandle));
			// Makes this host the focused element of its WPF focus scope, so WPF's logical focus
			// matches the native focus.
			DependencyObject focusScopeForElement = GetFocusScopeForElement(this);
			if (focusScopeForElement != null && FocusManager.GetFocusedElement(this) != this)
			{
				FocusManager.SetFocusedElement(focusScopeForElement, this);
			}
			_currentFocusState = FocusHandlingMode.WinHost;
			NWBCFocusManager.ChangeFocushandlingMode(FocusHandlingMode.WinHost, "NotifyFocusWithinHost", this);
			// Records this host as the last focused one, then reports user interaction to the
			// canvas.
			__hashCodeOfLastFocused = GetHashCode();
			UserInteractionInCanvas();
		}

		internal void NotifyFocusLeftHost()
		{
			Log.Verbose("NotifyFocusOutHost ", Native.DescribeWindow(_corehandle));
			_currentFocusState = FocusHandlingMode.LShape;
			NWBCFocusManager.ChangeFocushandlingMode(FocusHandlingMode.LShape, "NotifyFocusWithinHost", this);
			// The host that lost focus is recorded too, but with LShape saved, activation will not
			// refocus it.
			__hashCodeOfLastFocused = GetHashCode();
		}

		internal void UserInteractionInCanvas()
		{
			Canvas canvas = _canvas;
			if (canvas != null)
			{
				canvas.UserInteraction();
			}
			else
			{
				Log.Error("Unexpected: WindowsFormsHostExtended has no canvas");
			}
		}

		/// <summary>
		/// Walks visual parents until it finds a focus scope. It returns the element itself if that
		/// is a scope, or null if none is found.
		/// </summary>
		private static DependencyObject GetFocusScopeForElement(DependencyObject element)
		{
			while (element != null && !FocusManager.GetIsFocusScope(element))
			{
				element = VisualTreeHelper.GetParent(element);
			}
			return element;
		}

		public override bool TabInto(TraversalRequest request)
		{
			using (new Footprint())
			{
				// While the focus manager ignores tab-ins, the host turns down the tab and focus
				// moves on.
				if (NWBCFocusManager.IgnoreTabInto)
				{
					return false;
				}
				// Read before the mode is switched, so it tells whether focus is newly entering
				// the host.
				bool wasWinHost = _currentFocusState == FocusHandlingMode.WinHost;
				IKeyboardInputSite keyboardInputSite = ((IKeyboardInputSink)this).KeyboardInputSite;
				NWBCFocusManager.ChangeFocushandlingMode(FocusHandlingMode.WinHost, "WinHostTabInto", this);
				bool result = base.TabInto(request);
				if (result && request.FocusNavigationDirection == FocusNavigationDirection.First)
				{
					NotifyFocusWithinHost();
				}
				// The value returned comes from this second base.TabInto call. The first call only
				// decides whether to notify, for First.
				result = base.TabInto(request);
				// When focus enters a SAP GUI child from outside: First goes to the transaction
				// field, Last to the system field, and any other direction to the dynpro.
				if (!wasWinHost && Child != null && Child is SapguiContainerControl && _canvas is SapGuiCanvas)
				{
					SapGuiCanvas sapGuiCanvas = _canvas as SapGuiCanvas;
					FocusAction placement = FocusAction.FocusToDynpro;
					if (request.FocusNavigationDirection == FocusNavigationDirection.First)
					{
						placement = FocusAction.FocusToTransaction;
					}
					else if (request.FocusNavigationDirection == FocusNavigationDirection.Last)
					{
						placement = FocusAction.FocusToSystemField;
					}
					System.Windows.Rect lastFocusedPosition = NWBCFocusManager.LastFocusedPosition;
					sapGuiCanvas.SetFocus(placement, explicitFocus: false, lastFocusedPosition);
				}
				_currentFocusState = FocusHandlingMode.WinHost;
				return result;
			}
		}

		[SecurityCritical]
		bool IKeyboardInputSink.OnMnemonic(ref MSG msg, ModifierKeys modifiers)
		{
			if (_controlSite == null)
			{
				return false;
			}
			// Mnemonics are handed on only when a control site exists; otherwise none is handled.
			return _controlSite.OnMnemonic(ref msg);
		}

		[SecurityCritical]
		bool IKeyboardInputSink.TranslateChar(ref MSG msg, ModifierKeys modifiers)
		{
			// Always reports the character as not handled, so it follows normal routing.
			return false;
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				// Removes the filter and unhooks the parent's events, so neither the message loop
				// nor the parent window keeps a reference to this host.
				System.Windows.Forms.Application.RemoveMessageFilter(messageFilter);
				if (_parentWindow != null)
				{
					_parentWindow.Activated -= OnParentWindowActivated;
					_parentWindow.Deactivated -= OnParentWindowDeactivated;
					_parentWindow = null;
				}
				messageFilter = null;
			}
			base.Dispose(disposing);
		}

		private void ReplaceFlowDirectionMapping()
		{
			// Dropping the existing FlowDirection entry means WPF flow-direction changes go to
			// OnFlowDirectionChange.
			PropertyMap.Remove("FlowDirection");
			PropertyMap.Add("FlowDirection", OnFlowDirectionChange);
		}

		protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
		{
			base.OnPropertyChanged(e);
			e.Property.Name.Equals("FlowDirection");
		}

		private void OnFlowDirectionChange(object h, string propertyName, object value)
		{
			WindowsFormsHost windowsFormsHost = h as WindowsFormsHost;
			System.Windows.FlowDirection flowDirection = (System.Windows.FlowDirection)value;
			// RightToLeft maps to 1, and every other value to LTR (0). The value is only stored;
			// nothing is pushed to the child here.
			int childFlowDirection = ((flowDirection == System.Windows.FlowDirection.RightToLeft) ? 1 : 0);
			if (_currentChildFlowDirection != childFlowDirection)
			{
				_currentChildFlowDirection = childFlowDirection;
			}
		}
	}
}
