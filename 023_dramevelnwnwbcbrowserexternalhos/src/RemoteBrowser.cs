/*
 * Exposes a browser control over COM and turns the control's events into the COM source events
 * that a remote caller advises on. The constructor first captures the zoom, script-error and
 * element-event settings. It then subscribes lambdas that relay each control event to the matching
 * public event. Optional capabilities are wired only when the control implements them:
 * property-change notifications, remote input gestures, and the IE control's cookie, frame and
 * script-error hooks. Most members pass straight through to the control or to the process-wide
 * HttpInterceptor singleton, so interceptor settings are shared by everything in the process.
 * Reset restores the captured settings, and Dispose ends both the control and the window source.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Net;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Windows.Input;
using System.Windows.Interop;
using dramevel.nw.nwbc.browser.external;
using dramevel.nw.nwbc.browser.ie.controls;
using dramevel.nw.nwbc.browser_com.implementation.cookies;
using dramevel.nw.nwbc.util.cache;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.browser.externalhost
{
    /// <summary>
    /// forward says which way focus leaves the page; the constructor fills it from the control's
    /// UserTabOut Forward flag.
    /// </summary>
    public delegate bool TabOutHandler(bool forward);
    public delegate void KeyGestureHandler(Keys key, Keys modifiers);
    public delegate void FocusLostHandler(int newOwnerHwnd);
    public delegate void NotificationHandler();
    public delegate void WebResourceHandler(IWebResourceEventArgs args);
    public delegate void NavigationStartingHandler(INavigationStartingEventArgs args);
    public delegate void DomContentLoadedHandler(IDomContentLoadedEventArgs args);
    public delegate void CancellableHandler(ICancellableEventArgs args);
    public delegate void NavigationFailedHandler(INavigationFailedEventArgs args);
    /// <summary>
    /// A handler may set nativeBrowserMonikerName to a moniker string, which
    /// Browser_NewWindowRequested binds as the new window's control; leaving it unset leaves
    /// NewWebBrowserCtrl untouched.
    /// </summary>
    public delegate void NewWindowRequestedHandler(INewWindowRequestedEventArgs args, ref string nativeBrowserMonikerName);
    public delegate void RefreshHandler(IRefreshEventArgs args);
    public delegate void FileDownloadHandler(IFileDownloadEventArgs args);
    public delegate void BasicAuthenticationHandler(IBasicAuthenticationRequestedEventArgs args);
    public delegate void TextHandler(string text);
    public delegate void TryLeaveCompleteHandler(bool succeeded);
    public delegate void ResourceDownloadHandler(IResourceDownloadEventArgs args);
    /// <summary>
    /// Receives the url and the cookies already present; the IE relay in the constructor always
    /// passes an empty present list.
    /// </summary>
    public delegate List<Cookie> MissingCookiesHandler(string url, List<Cookie> presentCookies);
    /// <summary>
    /// With no subscriber the IE relay answers false.
    /// </summary>
    public delegate bool TryNavigateInExistingFrameHandler(INavigateData navData);
    public delegate void CertificateIssueHandler(ICertificateIssueEventArgs args);
    public delegate void CookiesSetHandler(string url, string cookieHeaders);

    /// <summary>
    /// The browser control of this host process as the shell's ExternalWebBrowserCtrl reaches it over COM
    /// (IRemoteBrowser): calls go to the control, and the control's events go back as the IRemoteBrowserEvents the
    /// shell advised on (the .NET events below, named after the interface's methods).
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    [ComSourceInterfaces(typeof(IRemoteBrowserEvents))]
    public class RemoteBrowser : IRemoteBrowser
    {
        /// <summary>
        /// The wrapped control; each IRemoteBrowser member reads or writes it, and the optional
        /// members test it against further interfaces such as IRemotableWebBrowserCtrl or
        /// IEmulationModeHandler.
        /// </summary>
        private readonly IWebBrowserCtrl _browser;
        /// <summary>
        /// Its Handle is MainWindowHandle, and Dispose disposes it after the browser.
        /// </summary>
        private readonly HwndSource _hwndSource;
        /// <summary>
        /// These three values are captured once in the constructor, before any remote call can
        /// change them, so Reset can put them back.
        /// </summary>
        private readonly int _initialOpticalZoom;
        private readonly bool _initialIgnoreScriptErrors;
        private readonly bool _initialEnableElementEvents;

        public RemoteBrowser(IWebBrowserCtrl browser, HwndSource hwndSource)
        {
            _browser = browser;
            _hwndSource = hwndSource;
            _initialOpticalZoom = browser.OpticalZoom;
            _initialIgnoreScriptErrors = browser.IgnoreScriptErrors;
            _initialEnableElementEvents = browser.EnableElementEvents;

            // Each relay reads the public event at fire time, so handlers added after construction
            // still receive it, and with no handler the ?. makes the relay a no-op.
            browser.NavigationStarting += (s, e) => OnNavigationStarting?.Invoke(e);
            browser.NavigationCompleted += (s, e) => OnNavigationCompleted?.Invoke(e);
            browser.DomContentLoaded += (s, e) => OnDomContentLoaded?.Invoke(e);
            browser.NavigationFailed += (s, e) => OnNavigationFailed?.Invoke(e);
            // New windows go through a named method because the handler's answer has to be written
            // back into the event args.
            browser.NewWindowRequested += Browser_NewWindowRequested;
            browser.Closing += (s, e) => OnClosing?.Invoke(e);
            browser.UserRefresh += (s, e) => OnUserRefresh?.Invoke(e);
            browser.UserNewWindow += (s, e) => OnUserNewWindow?.Invoke();
            browser.FileDownload += (s, e) => OnFileDownload?.Invoke(e);
            browser.FaviconUrlChanged += (s, e) => OnFaviconUrlChanged?.Invoke(e);
            browser.ScriptObjectAvailable += (s, e) => OnScriptObjectAvailable?.Invoke(e);
            browser.BasicAuthenticationRequested += (s, e) => OnBasicAuthenticationRequested?.Invoke(e);
            browser.ResourceDownloadStarting += (s, e) => OnResourceDownloadStarting?.Invoke(e);
            browser.ResourceDownloaded += (s, e) => OnResourceDownloaded?.Invoke(e);
            // Only the Forward flag crosses to the delegate, and the handler's bool result is not
            // handed back to the control.
            browser.UserTabOut += (s, e) => OnTabOut?.Invoke(e.Forward);
            browser.CertificateIssue += (s, e) => OnCertificateIssue?.Invoke(e);
            // Cookie headers come from the singleton HttpInterceptor rather than from the control
            // itself.
            HttpInterceptor.Instance.CookiesSet += (url, cookieHeaders) => OnCookiesSet?.Invoke(url, cookieHeaders);
            // Property names are relayed as plain strings, for example "DocumentTitle", and only
            // when the control implements INotifyPropertyChanged.
            if (browser is INotifyPropertyChanged notifying)
            {
                notifying.PropertyChanged += (s, e) => OnPropertyChanged?.Invoke(e.PropertyName);
            }
            if (browser is IRemoteInputGestureTransmitter transmitter)
            {
                // Assumes the transmitted gesture is a KeyGesture, since the cast throws
                // otherwise; Handled becomes true whenever OnKeyGesture has a subscriber.
                transmitter.RemoteInputGesture += (s, e) => e.Handled = FireInputGesture((KeyGesture)e.InputGesture);
            }
            if (browser is IeBrowserCtrl ie)
            {
                // The list of present cookies is always empty on this path.
                ie.SyncLocalCookies += url => OnMissingCookiesRequested?.Invoke(url, new List<Cookie>());
                // ?? false turns "no subscriber" into false.
                ie.TryNavigateInExistingFrame += navData => OnTryNavigateInExistingFrame?.Invoke(navData) ?? false;
                ie.JavascriptError += message => OnJavascriptError?.Invoke(message);
            }
        }

        public event TabOutHandler OnTabOut;
        public event KeyGestureHandler OnKeyGesture;
        /// <summary>
        /// Carries the new focus owner's window handle as a 32-bit int, as produced by
        /// FireFocusLost.
        /// </summary>
        public event FocusLostHandler OnFocusLost;
        public event NotificationHandler OnFocusReceived;
        public event NotificationHandler OnMenuShortcut;
        public event NotificationHandler OnUiBlocked;
        public event NotificationHandler OnUiUnblocked;
        public event NotificationHandler OnUserInteraction;
        public event WebResourceHandler OnFaviconUrlChanged;
        public event NavigationStartingHandler OnNavigationStarting;
        public event WebResourceHandler OnNavigationCompleted;
        public event DomContentLoadedHandler OnDomContentLoaded;
        public event CancellableHandler OnClosing;
        public event NavigationFailedHandler OnNavigationFailed;
        public event NewWindowRequestedHandler OnNewWindowRequested;
        public event WebResourceHandler OnScriptObjectAvailable;
        public event RefreshHandler OnUserRefresh;
        public event NotificationHandler OnUserNewWindow;
        public event FileDownloadHandler OnFileDownload;
        public event BasicAuthenticationHandler OnBasicAuthenticationRequested;
        public event TextHandler OnPropertyChanged;
        public event TryLeaveCompleteHandler OnTryLeaveComplete;
        public event ResourceDownloadHandler OnResourceDownloadStarting;
        public event ResourceDownloadHandler OnResourceDownloaded;
        public event MissingCookiesHandler OnMissingCookiesRequested;
        public event TryNavigateInExistingFrameHandler OnTryNavigateInExistingFrame;
        public event TextHandler OnJavascriptError;
        public event CertificateIssueHandler OnCertificateIssue;
        public event CookiesSetHandler OnCookiesSet;

        /// <summary>
        /// The shell answers a new window with another hosted browser: the native browser it names by moniker takes the
        /// new window's page.
        /// </summary>
        private void Browser_NewWindowRequested(object sender, INewWindowRequestedEventArgs e)
        {
            // Starts null, so a handler that does not answer leaves the new window to the control.
            string nativeBrowserMonikerName = null;
            OnNewWindowRequested?.Invoke(e, ref nativeBrowserMonikerName);
            if (nativeBrowserMonikerName.IsSet())
            {
                // Marshal.BindToMoniker resolves the name to the running COM object, and the
                // wrapper hands it on as the new window's control; a name that cannot be bound
                // throws from here into the control's event.
                e.NewWebBrowserCtrl = new NativeBrowserWrapper(Marshal.BindToMoniker(nativeBrowserMonikerName));
            }
        }

        /// <summary>A native browser of another host process, handed on as the control of a new window.</summary>
        private class NativeBrowserWrapper : IControlWrapper
        {
            public NativeBrowserWrapper(object control)
            {
                Control = control;
            }

            public object Control { get; }
            /// <summary>
            /// Only stored; this class never reads it.
            /// </summary>
            public object Canvas { get; set; }
        }

        /// <summary>
        /// Null when the wrapped Control is not a Windows Forms control; the cast to
        /// IControlWrapper throws if the browser does not implement it.
        /// </summary>
        private Control WebBrowserControl => ((IControlWrapper)_browser).Control as Control;

        #region IRemoteBrowser

        public IntPtr MainWindowHandle => _hwndSource.Handle;

        public bool TabInto()
        {
            // Returns false when there is no Windows Forms control or when Focus does not succeed.
            return WebBrowserControl?.Focus() ?? false;
        }

        /// <summary>Set while the shell wants the browser to take the focus; the host's focus timer serves it.</summary>
        public bool FocusRequested { get; set; }

        /// <summary>
        /// Null when the control is not remotable.
        /// </summary>
        public string NativeBrowserMonikerName => (_browser as IRemotableWebBrowserCtrl)?.NativeBrowserMonikerName;

        /// <summary>
        /// Any call that reaches this object gets true; if the host process has died, the COM call
        /// itself fails instead.
        /// </summary>
        public bool IsAlive => true;

        /// <summary>Back to the settings the browser had when this host started, for reuse from the pool.</summary>
        public void Reset()
        {
            // Only these five values are restored; DpiScaleFactor, EmulationMode and the
            // interceptor settings keep whatever was last set.
            FocusRequested = false;
            _browser.Opener = null;
            _browser.OpticalZoom = _initialOpticalZoom;
            _browser.IgnoreScriptErrors = _initialIgnoreScriptErrors;
            _browser.EnableElementEvents = _initialEnableElementEvents;
        }

        public bool Busy => _browser.Busy;
        public bool CanGoBack => _browser.CanGoBack;
        public string BrowserEngine => _browser.BrowserEngine;
        public string BrowserVersion => _browser.BrowserVersion;
        public string DocumentTitle => _browser.DocumentTitle;

        public double DpiScaleFactor
        {
            get => _browser.DpiScaleFactor;
            set => _browser.DpiScaleFactor = value;
        }

        public bool EnableElementEvents
        {
            get => _browser.EnableElementEvents;
            set => _browser.EnableElementEvents = value;
        }

        /// <summary>
        /// Write-only, because no getter is exposed for the font size.
        /// </summary>
        public FontSize FontSize
        {
            set => _browser.FontSize = value;
        }

        public bool IgnoreScriptErrors
        {
            get => _browser.IgnoreScriptErrors;
            set => _browser.IgnoreScriptErrors = value;
        }

        public string LocationUrl => _browser.LocationUrl;

        public int OpticalZoom
        {
            get => _browser.OpticalZoom;
            set => _browser.OpticalZoom = value;
        }

        /// <summary>
        /// Sent as the enum member's name, so the value crosses COM as text.
        /// </summary>
        public string ReadyState => _browser.ReadyState.ToString();

        public string DocumentMonikerName => (_browser as IRemotableWebBrowserCtrl)?.DocumentMonikerName;

        public SecurityEncryptionLevel SecurityLevel => _browser.SecurityLevel;

        /// <summary>
        /// Null when the control is not remotable or has no debug tools type.
        /// </summary>
        public string DebugToolsType => (_browser as IRemotableWebBrowserCtrl)?.DebugToolsType?.AssemblyQualifiedName;

        /// <summary>
        /// The opener lives in the shell's process; the browser only learns that there is one (it is given itself as
        /// the opener, which it uses only to know it is a popup).
        /// </summary>
        public bool HasOpener
        {
            get => _browser.Opener != null;
            set => _browser.Opener = value ? _browser : null;
        }

        public bool EnableEmulationModeInjection
        {
            // This is a process-wide setting of the interceptor singleton, not of this browser.
            get => HttpInterceptor.Instance.EmulationModeInjectionEnabled;
            set => HttpInterceptor.Instance.EmulationModeInjectionEnabled = value;
        }

        public bool UseOriginalUserAgentForStandardmodes
        {
            // Reads false, and ignores writes, when the control is not remotable.
            get => (_browser as IRemotableWebBrowserCtrl)?.UseOriginalUserAgentForStandardmodes ?? false;
            set
            {
                if (_browser is IRemotableWebBrowserCtrl remotable)
                {
                    remotable.UseOriginalUserAgentForStandardmodes = value;
                }
            }
        }

        public uint SecurityFlagsForTrustedZone
        {
            // The flag bits pass through unchanged to the process-wide interceptor.
            get => HttpInterceptor.Instance.SecurityFlagsForTrustedZone;
            set => HttpInterceptor.Instance.SecurityFlagsForTrustedZone = value;
        }

        /// <summary>Ends the browser and the host window; the host's dispatcher loop, and so the process, ends with it.</summary>
        public void Dispose()
        {
            // The browser is disposed before the window source that hosts it.
            _browser.Dispose();
            _hwndSource.Dispose();
        }

        public void ExecuteScript(string script) => _browser.ExecuteScript(script);

        public IJavascriptResponse EvaluateScript(string name, object[] parameters) => _browser.EvaluateScript(name, parameters);

        /// <summary>
        /// Blocks the calling thread on the asynchronous read through .Result, so a failure
        /// surfaces as an AggregateException.
        /// </summary>
        public string GetDocumentText() => _browser.GetDocumentTextAsync().Result;

        public IJavascriptResponse InvokeJsObjectMethod(object jsObject, string methodName, object[] methodParams)
            => _browser.InvokeJsObjectMethod(jsObject, methodName, methodParams);

        public void Navigate(string urlString) => _browser.Navigate(urlString);

        public void Navigate(INavigateData navData) => _browser.Navigate(navData);

        public void Refresh(bool completely) => _browser.Refresh(completely);

        public void Back() => _browser.Back();

        public void SetExternal(object windowExternal) => _browser.SetExternal(windowExternal);

        public void Stop() => _browser.Stop();

        /// <summary>The outcome comes back later as OnTryLeaveComplete.</summary>
        public void TryLeavePage()
        {
            // The callback may run after this method returns; OnTryLeaveComplete is read when the
            // callback runs.
            _browser.TryLeavePage(succeeded => OnTryLeaveComplete?.Invoke(succeeded));
        }

        public void SetTraceLevel(int traceLevel, int httpInterceptorTraceLevel)
        {
            // Sets the process-wide log level and the interceptor trace mode; neither value is
            // range-checked here.
            LogInfrastructure.TraceLevel = (TraceLevel)traceLevel;
            HttpInterceptor.Instance.TraceMode = httpInterceptorTraceLevel;
        }

        public string EmulationMode
        {
            // Null on read, and a no-op on write, when the control has no emulation-mode support.
            get => (_browser as IEmulationModeHandler)?.EmulationMode;
            set
            {
                if (_browser is IEmulationModeHandler handler)
                {
                    handler.EmulationMode = value;
                }
            }
        }

        public void SetDefaultEmulationMode(string mode) => (_browser as IEmulationModeHandler)?.SetDefaultEmulationMode(mode);

        public void SetCacheLocation(string location)
        {
            // Stored in a static of CacheManagerFactory, so it is shared by the whole process.
            CacheManagerFactory.CacheLocation = location;
        }

        #endregion

        #region Notifications of the host program

        /// <summary>
        /// Raised from this process's own code toward the shell, not through IRemoteBrowser.
        /// </summary>
        public void FireFocusReceived() => OnFocusReceived?.Invoke();

        /// <summary>
        /// ToInt32 keeps the handle as a 32-bit int and throws an OverflowException in a 64-bit
        /// process if the value does not fit.
        /// </summary>
        public void FireFocusLost(IntPtr newOwner) => OnFocusLost?.Invoke(newOwner.ToInt32());

        public void FireUiBlocked() => OnUiBlocked?.Invoke();

        public void FireUiUnblocked() => OnUiUnblocked?.Invoke();

        /// <summary>Hands a key gesture to the shell; true (handled) when the shell listens.</summary>
        public bool FireInputGesture(KeyGesture gesture)
        {
            // With no subscriber the method returns false, so the gesture's Handled stays false.
            if (OnKeyGesture == null)
            {
                return false;
            }
            // WPF modifier flags map one by one to WinForms Keys bits, and ModifierKeys.Windows
            // has no mapping and is dropped; for example, Ctrl+Shift gives Keys.Control |
            // Keys.Shift.
            var modifiers = Keys.None;
            if (gesture.Modifiers.HasFlag(ModifierKeys.Alt)) modifiers |= Keys.Alt;
            if (gesture.Modifiers.HasFlag(ModifierKeys.Control)) modifiers |= Keys.Control;
            if (gesture.Modifiers.HasFlag(ModifierKeys.Shift)) modifiers |= Keys.Shift;
            // KeyInterop turns the WPF Key into its Win32 virtual-key code, which equals the
            // WinForms Keys value; for example, Key.F5 gives 116, which is Keys.F5.
            OnKeyGesture((Keys)KeyInterop.VirtualKeyFromKey(gesture.Key), modifiers);
            return true;
        }

        #endregion
    }
}
