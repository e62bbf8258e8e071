// Stand-in for CefSharp.WinForms.Internals: running work on a control's UI thread, and listening to the messages of the
// browser's widget window.
using System;
using System.Windows.Forms;

namespace CefSharp.WinForms.Internals
{
    public static class ControlExtensions
    {
        /// <summary>Runs the action now on the UI thread, or queues it there from another thread; nothing once the control is gone.</summary>
        public static void InvokeOnUiThreadIfRequired(this Control control, Action action)
        {
            if (control.IsDisposed || control.Disposing)
            {
                return;
            }
            if (control.InvokeRequired)
            {
                control.BeginInvoke(action);
            }
            else
            {
                action();
            }
        }
    }

    /// <summary>Hands every message of the given window to the action before the window handles it.</summary>
    public class ChromeWidgetMessageInterceptor : NativeWindow
    {
        private readonly Action<Message> _forwardAction;

        public ChromeWidgetMessageInterceptor(Control browser, IntPtr chromeWidgetHostHandle, Action<Message> forwardAction)
        {
            _forwardAction = forwardAction;
            AssignHandle(chromeWidgetHostHandle);
            browser.HandleDestroyed += (sender, e) => ReleaseHandle();
        }

        protected override void WndProc(ref Message m)
        {
            _forwardAction?.Invoke(m);
            base.WndProc(ref m);
        }
    }
}
