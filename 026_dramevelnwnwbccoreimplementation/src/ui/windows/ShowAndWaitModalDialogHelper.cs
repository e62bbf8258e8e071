using dramevel.nw.nwbc.core.implementation.FocusHandling;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util.win32;
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.ui.windows
{
    /// <summary>
    /// Shows a window modelessly but makes it act modal to its owner. The owner is disabled through
    /// Win32, and the caller is blocked in a nested dispatcher frame until the window closes.
    /// </summary>
    internal sealed class ShowAndWaitModalDialogHelper
    {
        readonly Window _window;
        System.Windows.Threading.DispatcherFrame _dispatcherFrame;
        bool _windowClosingCalled;

        internal static void ShowWindoModalToParent(Window window, UIElement focusElement = null)
        {
            // Without an owner there is nothing to disable, so plain WPF ShowDialog is used.
            if (window.Owner != null)
            {
                IntPtr hWnd = new System.Windows.Interop.WindowInteropHelper(window.Owner).Handle;
                // The owner must be disabled before Show, so it cannot take input while the dialog
                // is open.
                Native.EnableWindow(hWnd, false);

                ShowAndWaitModalDialogHelper helper = new ShowAndWaitModalDialogHelper(window);
                // Closing is hooked before showing so that closes done in code also re-enable the
                // owner.
                window.Closing += helper.SpecialDialogWindow_Closing;
                helper.ShowAndWait(focusElement);
                // Runs only after the nested frame has ended, that is, after the dialog has
                // closed.
                window.Owner.Activate();
            }
            else
            {
                window.ShowDialog();
            }
        }

        ShowAndWaitModalDialogHelper(Window window)
        {
            if (null == window)
            {
                throw new ArgumentNullException("window==null");
            }
            _window = window;
        }

        void ShowAndWait(UIElement focusElement)
        {
            // Only one nested frame per helper is allowed. A second call while waiting would leave
            // the first frame unreachable.
            if (null != _dispatcherFrame)
            {
                throw new InvalidOperationException("Cannot call ShowAndWait while waiting for a previous call to ShowAndWait to return.");
            }

            _window.Closed += this.OnWindowClosed;

            if (null != focusElement)
            {
                // Focus is queued with a 150 delay so it lands after the window has been shown and
                // laid out.
                UI.Thread.BeginRun(new Task(
                    (state, args) =>
                    {
                        NWBCFocusManager.KeyboardFocus(focusElement);
                    }), 150, "Delay Keyboardfocus of defaultbutton.");
            }

            _window.Show();

            _dispatcherFrame = new System.Windows.Threading.DispatcherFrame();
            // Blocks here, while still pumping messages, until OnWindowClosed sets Continue to
            // false.
            System.Windows.Threading.Dispatcher.PushFrame(_dispatcherFrame);

            // this ensures the window is correctly shown on screen before some 
            // action executed after ShowDialog processes queue events which
            // may cause the window loses focus
            DoEvents();
        }

        void OnWindowClosed(object source, EventArgs eventArgs)
        {
            // Guards against Closed arriving when no frame is active.
            if (null == _dispatcherFrame)
            {
                return;
            }

            _window.Closed -= this.OnWindowClosed;
            // Ends the nested frame, which lets ShowAndWait return.
            _dispatcherFrame.Continue = false;
            _dispatcherFrame = null;

            // #294: When the 'X' close button is clicked (without calling CloseDialog on the MessageDialog),
            // SpecialDialogWindow_Closing will not be called.
            // Therefore we cannot enable all parent windows inside a Window.Closing event
            // handler, we must call this in the Window.Close event after
            // the Window.Closing event has completed. Otherwise, cancelling the Close
            // would prevent the modal parent window from being reenabled.
            if (false == _windowClosingCalled)
            {
                CleanUpInAnyCase(_window);
                _windowClosingCalled = false;
            }
        }

        void CleanUpInAnyCase(Window win)
        {
            // Unhooks Closing so that a second close path does not run this cleanup twice.
            win.Closing -= this.SpecialDialogWindow_Closing;

            // if a modal dialog window closes, we must enable its parent window again
            // because we maybe want to show more than one message in the onclick event            
            IntPtr ownhWnd = new System.Windows.Interop.WindowInteropHelper(win).Handle;
            Native.EnableWindow(ownhWnd, false);
            if (win.Owner != null)
            {
                IntPtr hWnd = new System.Windows.Interop.WindowInteropHelper(win.Owner).Handle;
                Native.EnableWindow(hWnd, true); // this also reactivates the window
            }
        }

        void SpecialDialogWindow_Closing(object sender, CancelEventArgs e)
        {
            Window win = (Window)sender;
            this.CleanUpInAnyCase(win);

            _windowClosingCalled = true;
        }

        static void DoEvents()
        {
            // The callback is queued at Background priority, so every pending higher-priority
            // item, such as render and input, runs before this frame exits.
            System.Windows.Threading.DispatcherFrame frame = new System.Windows.Threading.DispatcherFrame(exitWhenRequested: true);

            System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke
            (
                System.Windows.Threading.DispatcherPriority.Background,
                (System.Threading.SendOrPostCallback)delegate (object arg)
                {
                    var f = arg as System.Windows.Threading.DispatcherFrame;
                    f.Continue = false;
                },
                frame
            );
            System.Windows.Threading.Dispatcher.PushFrame(frame);
        }
    }
}
