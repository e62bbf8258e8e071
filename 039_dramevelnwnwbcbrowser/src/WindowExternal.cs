namespace dramevel.nw.nwbc.browser
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// The object a page reaches as window.external, as the browser controls listen to it: the script object is ready,
    /// the page opens or resizes a window, posts a message to another window, registers its message receiver or asks
    /// for the proxy of another window.
    /// </summary>
    public interface IWindowExternal
    {
        event EventHandler<IScriptObjectAvailableEventArgs> ScriptObjectAvailable;
        event EventHandler<IWindowOpeningEventArgs> WindowOpening;
        event EventHandler<IPopupResizeEventArgs> PopupResize;
        event EventHandler<IMessagePostedEventArgs> MessagePosted;
        event EventHandler<IMessageReceiverRegisteredEventArgs> MessageReceiverRegistered;
        event EventHandler<IWindowProxyRequestedEventArgs> WindowProxyRequested;
        /// <summary>The opener's window the page gets as window.external.OpenerProxy.</summary>
        void SetOpenerProxy(object openerProxy);
    }

    /// <summary>
    /// window.external of a page that has no shell API: it only carries the calls the controls' injected scripts make
    /// (script ready, window.open, resizeTo, postMessage between windows) to the control as events.
    /// </summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.AutoDispatch)]
    public class EmptyWindowExternal : IWindowExternal
    {
        public event EventHandler<IScriptObjectAvailableEventArgs> ScriptObjectAvailable;
        public event EventHandler<IWindowOpeningEventArgs> WindowOpening;
        public event EventHandler<IPopupResizeEventArgs> PopupResize;
        public event EventHandler<IMessagePostedEventArgs> MessagePosted;
        public event EventHandler<IMessageReceiverRegisteredEventArgs> MessageReceiverRegistered;
        public event EventHandler<IWindowProxyRequestedEventArgs> WindowProxyRequested;

        public object OpenerProxy { get; private set; }

        public void SetOpenerProxy(object openerProxy)
        {
            OpenerProxy = openerProxy;
        }

        /// <summary>The page's script is ready: returns the script the listeners want run in its scope (or null).</summary>
        public string scriptReady(string url, bool topLevel, string documentMode)
        {
            var args = new ScriptObjectAvailableEventArgs(url, topLevel, documentMode);
            ScriptObjectAvailable?.Invoke(this, args);
            return args.ScriptToExecuteInScope;
        }

        public void windowOpening(string windowId, string openerWindowId, string features, object openerProxy)
        {
            WindowOpening?.Invoke(this, new WindowOpeningEventArgs(windowId, openerWindowId, features, openerProxy));
        }

        public void resizeNwbcPopup(int width, int height)
        {
            PopupResize?.Invoke(this, new PopupResizeEventArgs(width, height));
        }

        public void postMessage(object message, string targetOrigin, string targetWindowId, string origin, string sourceWindowId)
        {
            MessagePosted?.Invoke(this, new MessagePostedEventArgs(message, targetOrigin, targetWindowId, origin, sourceWindowId));
        }

        public void registerMessageReceiver(object receiver, string windowId, string currentLocation)
        {
            MessageReceiverRegistered?.Invoke(this, new MessageReceiverRegisteredEventArgs(receiver, windowId, currentLocation));
        }

        /// <summary>The proxy of the named window the page may script (null when no listener knows it).</summary>
        public object getWindowProxy(string windowName, string openerLocation)
        {
            var args = new WindowProxyRequestedEventArgs(windowName, openerLocation);
            WindowProxyRequested?.Invoke(this, args);
            return args.WindowProxy;
        }
    }

    /// <summary>A window of another browser control as a page's script sees it (window.open result, window.opener).</summary>
    [ComVisible(true)]
    public interface IWindowProxy
    {
        string name { get; }
        bool closed { get; }
        ILocation location { get; }
        IWindowProxy parent { get; }
        IWindowProxy self { get; }
        IWindowProxy top { get; }
        IWindowProxy window { get; }
        void blur();
        void close();
        void focus();
        void postMessageInternal(string messageAsJson, string targetOrigin, string origin, string sourceWindowName);
    }

    /// <summary>window.location of such a window.</summary>
    [ComVisible(true)]
    public interface ILocation
    {
        string href { get; set; }
        string[] ancestorOrigins { get; set; }
        string protocol { get; set; }
        string host { get; set; }
        string port { get; set; }
        string hostname { get; set; }
        string pathname { get; set; }
        string search { get; set; }
        string hash { get; set; }
        string origin { get; }
        void assign(string url);
        void reload();
        void replace(string url);
        string toString();
    }
}
