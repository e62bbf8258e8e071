using dramevel.nw.nwbc.util.win32;
using System;
using System.Runtime.InteropServices;
using System.Windows.Input;
using System.Windows.Interop;

namespace dramevel.nw.nwbc.browser.external
{
  /// <summary>
  /// Shows the window of a browser running in the host process (NwbcBrowserHost) inside the shell's WPF tree, and
  /// keeps WPF's keyboard focus in step with the focus of that window: tabbing into the host asks the remote browser
  /// (TabIn), focusing the host asks for focus there (SetFocus), and the remote browser reports when it gained or lost
  /// the focus.
  /// </summary>
  public class RemoteBrowserHost : HwndHost
  {
    private readonly IntPtr _remoteWindow;

    public RemoteBrowserHost(IntPtr remoteWindow, bool hasRemoteInstancesInUiThread)
    {
      _remoteWindow = remoteWindow;
      HasRemoteInstancesInUiThread = hasRemoteInstancesInUiThread;
    }

    /// <summary>The host whose remote browser has the focus, if any.</summary>
    private static RemoteBrowserHost _focusedHost;

    /// <summary>The shell window the host is shown in.</summary>
    public System.Windows.Window ParentWindow { get; set; }

    /// <summary>Whether the remote browser has the keyboard focus.</summary>
    public bool FocusWithinHost { get; private set; }

    /// <summary>Forgets the remote browser's focus, before a canvas that is no remote browser takes it.</summary>
    public static void ClearFocus()
    {
      if (_focusedHost != null)
      {
        _focusedHost.FocusWithinHost = false;
        _focusedHost = null;
      }
    }

    /// <summary>Whether the host process has shown browsers in this UI thread before (it is a pooled one).</summary>
    public bool HasRemoteInstancesInUiThread { get; }

    /// <summary>Asked when the keyboard tabs into the host: true when the remote browser took the focus.</summary>
    public event Func<TraversalRequest, bool> TabIn;

    /// <summary>Raised when WPF gives the host the keyboard focus.</summary>
    public event Action SetFocus;

    [DllImport("user32.dll")]
    private static extern IntPtr SetParent(IntPtr child, IntPtr newParent);

    protected override HandleRef BuildWindowCore(HandleRef hwndParent)
    {
      SetParent(_remoteWindow, hwndParent.Handle);
      return new HandleRef(this, _remoteWindow);
    }

    /// <summary>The window belongs to the host process: it is only taken out of the shell's window.</summary>
    protected override void DestroyWindowCore(HandleRef hwnd)
    {
      SetParent(hwnd.Handle, IntPtr.Zero);
    }

    protected override bool TabIntoCore(TraversalRequest request)
    {
      return TabIn?.Invoke(request) ?? false;
    }

    protected override void OnGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
    {
      base.OnGotKeyboardFocus(e);
      SetFocus?.Invoke();
    }

    /// <summary>The remote browser got the focus: WPF's focus moves onto the host.</summary>
    public void OnFocusReceived()
    {
      ClearFocus();
      FocusWithinHost = true;
      _focusedHost = this;
      if (!IsKeyboardFocusWithin)
      {
        Focus();
      }
    }

    /// <summary>The remote browser lost the focus to <paramref name="newOwner"/>: WPF lets go of it unless the new owner lies in the remote window.</summary>
    public void OnFocusLost(IntPtr newOwner)
    {
      if (_focusedHost == this)
      {
        ClearFocus();
      }
      if (IsKeyboardFocusWithin && newOwner != _remoteWindow && !Native.IsChild(_remoteWindow, newOwner))
      {
        Keyboard.ClearFocus();
      }
    }
  }
}
