namespace dramevel.nw.nwbc.browser_com.api
{
    using System;
    using System.Collections.Generic;
    using System.Windows.Forms;
    using dramevel.nw.nwbc.browser.api;

    /// <summary>How a browser was created: FILE in the shell's process, EXE again after its browser process ended.</summary>
    public enum BrowserStyle
    {
        FILE,
        EXE
    }

    /// <summary>A browser a controller created: its IE-style control, once it is ready.</summary>
    public interface IBrowser
    {
        IWebBrowserCtrl BrowserWrapper { get; }
        bool IsReady { get; }
        event EventHandler BrowserCreated;
    }

    /// <summary>
    /// Creates the browser of a web canvas host and puts its control into the host: the IE browser control (loaded by
    /// assembly name from the shell's folder, like the browser factory does) through its IE-style surface. When the
    /// browser ends unexpectedly (its instance crashed), PipeShutDown tells the host.
    /// </summary>
    public class BrowserController
    {
        /// <summary>The IE browser control, used when no other browser class is named.</summary>
        private const string DefaultBrowserClass = "dramevel.nw.nwbc.browser.ie.controls.IeBrowserCtrl, NwbcBrowserIE";

        private Browser _browser;

        public event EventHandler PipeShutDown;

        public BrowserStyle Style { get; private set; }

        /// <summary>Creates the browser of the given class ("Type, Assembly"; empty for the IE control) inside parent.</summary>
        public IBrowser CreateBrowser(string browserClass, Control parent, BrowserStyle style)
        {
            Type type = Type.GetType(string.IsNullOrEmpty(browserClass) ? DefaultBrowserClass : browserClass, true);
            var wrapper = (IWebBrowserCtrl)Activator.CreateInstance(type);
            var crashing = wrapper as browser.IWebBrowserCtrl;
            if (crashing != null)
            {
                crashing.InstanceCrashed += (sender, e) => PipeShutDown?.Invoke(this, EventArgs.Empty);
            }
            Style = style;
            _browser = new Browser(wrapper);
            parent.Controls.Add(wrapper.Ctrl);
            BrowserProcessManager.Instance.Add(this);
            return _browser;
        }

        public IBrowser GetBrowser()
        {
            return _browser;
        }

        /// <summary>Moves the browser's control into another host.</summary>
        public void ReparentWrapper(IWebBrowserCtrl wrapper, Control newParent)
        {
            wrapper.Ctrl.Parent?.Controls.Remove(wrapper.Ctrl);
            newParent.Controls.Add(wrapper.Ctrl);
        }

        private class Browser : IBrowser
        {
            internal Browser(IWebBrowserCtrl wrapper)
            {
                BrowserWrapper = wrapper;
            }

            public IWebBrowserCtrl BrowserWrapper { get; }

            /// <summary>The control is created synchronously, so it is ready at once.</summary>
            public bool IsReady => BrowserWrapper != null;

            /// <summary>Never raised: the control exists when CreateBrowser returns (IsReady).</summary>
            public event EventHandler BrowserCreated
            {
                add { }
                remove { }
            }
        }
    }

    /// <summary>The controllers whose browsers are alive; one whose browser no host holds any more can be reused.</summary>
    public class BrowserProcessManager
    {
        public static readonly BrowserProcessManager Instance = new BrowserProcessManager();

        private readonly List<BrowserController> _controllers = new List<BrowserController>();

        internal void Add(BrowserController controller)
        {
            _controllers.Add(controller);
        }

        public BrowserController FindAnyControllerToReUse()
        {
            _controllers.RemoveAll(c => c.GetBrowser().BrowserWrapper.Ctrl.IsDisposed);
            return _controllers.Find(c => c.GetBrowser().BrowserWrapper.Ctrl.Parent == null);
        }
    }
}
