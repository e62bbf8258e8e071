/*
 * Implements the explicit IE-style interface on top of the native ActiveX control. Property
 * getters read the control, a few settings only keep what callers set, and each navigate overload
 * builds an IeNavigateData and goes through this class's own Navigate. The IE-style events are
 * backed by private events. Adding the first handler to any of them calls HookIeStyleEvents, which
 * subscribes once to all native events and re-raises each with this control as sender. For
 * cancellable events, the native cancel flag is copied into the args before the handlers run and
 * read back after, so a handler can veto the native action.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using AxBrowserUtil;
using dramevel.nw.nwbc.browser.events;
using mshtml;

namespace dramevel.nw.nwbc.browser.ie.controls
{
    /// <summary>
    /// The IE-style surface of the control (browser.api.IWebBrowserCtrl) the older web canvas host drives: the native
    /// browser's properties and events handed on as they come, navigation and scripts through this control. The
    /// browser object of the top page is this control; frames keep the engine's own.
    /// </summary>
    public partial class IeBrowserCtrl : api.IWebBrowserCtrl
    {
        private IServiceProvider _serviceProvider;
        private string _scrollbars;
        private object _console;
        /// <summary>
        /// Read by api.IWebBrowserCtrl.Navigate(string) to attach headers to a plain url
        /// navigation.
        /// </summary>
        private Array _extraHeaders;
        /// <summary>
        /// Guards HookIeStyleEvents so the native events are subscribed only once; it is never
        /// reset, so removing every handler leaves the native subscriptions in place.
        /// </summary>
        private bool _ieStyleEventsHooked;

        /// <summary>
        /// Backing stores for the explicit interface events below; the native relays invoke these,
        /// and the add and remove accessors change them.
        /// </summary>
        private event EventHandler<beforeNavigate2EventArgs> _beforeNavigate2;
        private event EventHandler<navigateComplete2EventArgs> _navigateComplete2;
        private event EventHandler<documentCompleteEventArgs> _documentComplete;
        private event EventHandler<navigateErrorEventArgs> _navigateError;
        private event EventHandler<newWindow3EventArgs> _newWindow3;
        private event EventHandler<fileDownloadEventArgs> _fileDownloadEx;
        private event EventHandler<titleChangeEventArgs> _titleChange;
        private event EventHandler<setSecureLockIconEventArgs> _setSecureLockIcon;
        private event EventHandler<privacyImpactedStateChangeEventArgs> _privacyImpactedStateChange;
        private event EventHandler<windowClosingEventArgs> _windowClosing;
        private event EventHandler<onScriptErrorEventArgs> _onScriptError;
        private event EventHandler<onUserZoomChangedEventArgs> _onUserZoomChanged;
        private event EventHandler<MSHtmlEventArgs> _documentKeyUp;
        private event EventHandler<MSHtmlEventArgs> _documentMouseUp;
        private event EventHandler<MSHtmlEventArgs> _documentClick;
        private event EventHandler _downloadBegin;
        private event EventHandler _downloadComplete;
        private event EventHandler _onQuit;
        private event EventHandler _onUserRefresh;
        private event EventHandler _onUserNewWindow;

        Control api.IWebBrowserCtrl.Ctrl => _axBrowserCtrl;
        /// <summary>
        /// The Application object is this control, not the engine's own application object.
        /// </summary>
        object api.IWebBrowserCtrl.Application => this;
        bool api.IWebBrowser2.Busy => _axBrowserCtrl.Busy;
        string api.IWebBrowser2.LocationURL => _axBrowserCtrl.LocationURL;
        object api.IWebBrowser2.Document => _axBrowserCtrl.document;
        WebBrowserReadyState api.IWebBrowserCtrl.ReadyState => _axBrowserCtrl.ReadyState;

        bool api.IWebBrowserCtrl.EnableElementEvents
        {
            get => EnableElementEvents;
            // In this chained assignment the class's own property is set first and the native
            // control then gets the same value; the getter reads the class's copy.
            set => _axBrowserCtrl.EnableElementEvents = EnableElementEvents = value;
        }

        bool api.IWebBrowserCtrl.IgnoreScriptErrors
        {
            get => IgnoreScriptErrors;
            set => _axBrowserCtrl.IgnoreScriptErrors = IgnoreScriptErrors = value;
        }

        bool api.IWebBrowserCtrl.RegisterAsBrowser
        {
            get => _axBrowserCtrl.RegisterAsBrowser;
            set => _axBrowserCtrl.RegisterAsBrowser = value;
        }

        /// <summary>The host's services the native browser may ask for.</summary>
        IServiceProvider api.IWebBrowserCtrl.ServiceProvider
        {
            get => _serviceProvider;
            set => _serviceProvider = value;
        }

        /// <summary>The scroll bar style ("auto", "yes", "no") of the shown page's body.</summary>
        string api.IWebBrowserCtrl.Scrollbars
        {
            get => _scrollbars;
            set => _scrollbars = value;
        }

        /// <summary>The console object the page's script writes to.</summary>
        object api.IWebBrowserCtrl.Console
        {
            get => _console;
            set => _console = value;
        }

        /// <summary>Header lines ("Name: value") sent with every navigation to a URL.</summary>
        Array api.IWebBrowserCtrl.ExtraHeaders
        {
            get => _extraHeaders;
            set => _extraHeaders = value;
        }

        object api.IWebBrowserCtrl.GetOcx() => ActiveX;

        /// <summary>
        /// CleanUp is only an alias of Dispose.
        /// </summary>
        void api.IWebBrowserCtrl.CleanUp() => Dispose();

        void api.IWebBrowserCtrl.Navigate(string url)
        {
            // Without extra headers this is a plain navigation; otherwise each element's text is
            // joined with CRLF, so {"A: 1", "B: 2"} becomes "A: 1\r\nB: 2".
            if (_extraHeaders == null || _extraHeaders.Length == 0)
            {
                Navigate(url);
                return;
            }
            var navData = new IeNavigateData { Url = url };
            navData.AddHeaders(string.Join("\r\n", _extraHeaders.Cast<object>()));
            Navigate(navData);
        }

        void api.IWebBrowser2.Navigate(string url, ref object flags, ref object targetFrameName, ref object postData, ref object headers)
        {
            NavigateIeStyle(url, flags, targetFrameName, postData, headers);
        }

        void api.IWebBrowserCtrl.Navigate2(ref object url, ref object flags, ref object targetFrameName, ref object postData, ref object headers)
        {
            // A url object that is not a string becomes null here.
            NavigateIeStyle(url as string, flags, targetFrameName, postData, headers);
        }

        void api.IWebBrowser2.Navigate2(object url, object flags, object targetFrameName, object postData, object headers)
        {
            NavigateIeStyle(url as string, flags, targetFrameName, postData, headers);
        }

        private void NavigateIeStyle(string url, object flags, object targetFrameName, object postData, object headers)
        {
            var navData = new IeNavigateData
            {
                Url = url,
                Flags = flags,
                TargetFrameName = targetFrameName as string,
                PostData = postData as byte[] ?? (postData != null ? Encoding.UTF8.GetBytes(postData.ToString()) : null),
            };
            // A headers object that is not a string is passed on as null.
            navData.AddHeaders(headers as string);
            Navigate(navData);
        }

        void api.IWebBrowserCtrl.Refresh() => Refresh(false);

        void api.IWebBrowserCtrl.ExecWB(dramevel.nw.nwbc.util.win32.Native.OLECMDID cmdID, dramevel.nw.nwbc.util.win32.Native.OLECMDEXECOPT cmdexecopt, ref object pvaIn, ref object pvaOut)
        {
            // The command id and option cross from the util enums to the interop enums through
            // their int values, so both enums must keep the same numbering.
            _axBrowserCtrl.ExecWB((BrowserUtil.OLECMDID)(int)cmdID, (BrowserUtil.OLECMDEXECOPT)(int)cmdexecopt, ref pvaIn, ref pvaOut);
        }

        void api.IWebBrowserCtrl.ExecScript(string script) => ExecuteScript(script);

        object api.IWebBrowserCtrl.InvokeScript(string name, object[] args) => _axBrowserCtrl.InvokeScript(name, args);

        object api.IWebBrowserCtrl.GetScript() => _axBrowserCtrl.GetScript();

        string api.IWebBrowserCtrl.GetDocumentText() => _axBrowserCtrl.GetDocumentText();

        void api.IWebBrowserCtrl.GetScrollSize(out int scrollWidth, out int scrollHeight)
        {
            // A null document, a null body, or a body without IHTMLElement2 all yield 0 by 0.
            var body = (_axBrowserCtrl.document as IHTMLDocument2)?.body as IHTMLElement2;
            scrollWidth = body?.scrollWidth ?? 0;
            scrollHeight = body?.scrollHeight ?? 0;
        }

        /// <summary>The browser object of an event: this control for the top page, the engine's own for a frame.</summary>
        private object IeStyleDisp(object pDisp) => IsTopLevel(pDisp) ? this : pDisp;

        /// <summary>Relays the native browser's events to the IE-style events, once, when the first handler comes.</summary>
        private void HookIeStyleEvents()
        {
            // This check is the first step of every add accessor below, so subscribing to any one
            // event hooks all of them.
            if (_ieStyleEventsHooked)
            {
                return;
            }
            _ieStyleEventsHooked = true;
            // The zoom relay reads ax.OpticalZoom when the event fires, so it reports the
            // control's current zoom rather than a value from the native args.
            var ax = _axBrowserCtrl;
            ax.BeforeNavigate2 += (sender, ev) =>
            {
                // The native cancel flag seeds the args and the handlers' final Cancel is written
                // back, so any handler may cancel and a later handler may clear it again.
                var e = new beforeNavigate2EventArgs(IeStyleDisp(ev.pDisp), ev.uRL, ev.flags, ev.targetFrameName, ev.postData, ev.headers) { Cancel = ev.cancel };
                _beforeNavigate2?.Invoke(this, e);
                ev.cancel = e.Cancel;
            };
            ax.NavigateComplete2 += (sender, ev) => _navigateComplete2?.Invoke(this, new navigateComplete2EventArgs(IeStyleDisp(ev.pDisp), ev.uRL));
            ax.DocumentComplete += (sender, ev) => _documentComplete?.Invoke(this, new documentCompleteEventArgs(IeStyleDisp(ev.pDisp), ev.uRL));
            ax.NavigateError += (sender, ev) =>
            {
                var e = new navigateErrorEventArgs(IeStyleDisp(ev.pDisp), ev.uRL, ev.frame, ev.statusCode) { Cancel = ev.cancel };
                _navigateError?.Invoke(this, e);
                ev.cancel = e.Cancel;
            };
            ax.NewWindow3 += (sender, ev) =>
            {
                // ppDisp is passed as given, not through IeStyleDisp.
                var e = new newWindow3EventArgs(ev.ppDisp, ev.dwFlags, ev.bstrUrlContext, ev.bstrUrl) { Cancel = ev.cancel };
                _newWindow3?.Invoke(this, e);
                // A new window given as such a control loads in its engine.
                ev.ppDisp = e.PPDisp is IeBrowserCtrl newWindow ? newWindow._axBrowserCtrl.Application : e.PPDisp;
                ev.cancel = e.Cancel;
            };
            ax.FileDownload += (sender, ev) =>
            {
                // Handlers may replace ActiveDocument, and it is written back together with
                // Cancel.
                var e = new fileDownloadEventArgs(ev.activeDocument) { Cancel = ev.cancel };
                _fileDownloadEx?.Invoke(this, e);
                ev.activeDocument = e.ActiveDocument;
                ev.cancel = e.Cancel;
            };
            ax.TitleChange += (sender, ev) => _titleChange?.Invoke(this, new titleChangeEventArgs(ev.text));
            ax.SetSecureLockIcon += (sender, ev) => _setSecureLockIcon?.Invoke(this, new setSecureLockIconEventArgs(ev.secureLockIcon));
            ax.PrivacyImpactedStateChange += (sender, ev) => _privacyImpactedStateChange?.Invoke(this, new privacyImpactedStateChangeEventArgs(ev.bImpacted));
            ax.WindowClosing += (sender, ev) =>
            {
                var e = new windowClosingEventArgs(ev.isChildWindow) { Cancel = ev.cancel };
                _windowClosing?.Invoke(this, e);
                ev.cancel = e.Cancel;
            };
            ax.OnScriptError += (sender, ev) => _onScriptError?.Invoke(this, new onScriptErrorEventArgs(ev.pVal));
            ax.OnUserZoomChanged += (sender, ev) => _onUserZoomChanged?.Invoke(this, new onUserZoomChangedEventArgs(ax.OpticalZoom));
            ax.OnDocumentKeyup += (sender, ev) => _documentKeyUp?.Invoke(this, new MSHtmlEventArgs(ev.pEvtObj));
            ax.OnDocumentMouseup += (sender, ev) => _documentMouseUp?.Invoke(this, new MSHtmlEventArgs(ev.pEvtObj));
            ax.OnDocumentClick += (sender, ev) => _documentClick?.Invoke(this, new MSHtmlEventArgs(ev.pEvtObj));
            // These plain EventHandler relays forward the native EventArgs instance unchanged,
            // replacing only the sender with this control.
            ax.DownloadBegin += (sender, ev) => _downloadBegin?.Invoke(this, ev);
            ax.DownloadComplete += (sender, ev) => _downloadComplete?.Invoke(this, ev);
            ax.OnQuit += (sender, ev) => _onQuit?.Invoke(this, ev);
            ax.OnUserRefresh += (sender, ev) => _onUserRefresh?.Invoke(this, ev);
            ax.OnUserNewWindow += (sender, ev) => _onUserNewWindow?.Invoke(this, ev);
        }

        /// <summary>
        /// Each add accessor hooks the native events before storing the handler; remove only drops
        /// the handler, and the native relay then finds no subscriber.
        /// </summary>
        event EventHandler<beforeNavigate2EventArgs> api.IWebBrowserCtrl.BeforeNavigate2 { add { HookIeStyleEvents(); _beforeNavigate2 += value; } remove { _beforeNavigate2 -= value; } }
        event EventHandler<navigateComplete2EventArgs> api.IWebBrowserCtrl.NavigateComplete2 { add { HookIeStyleEvents(); _navigateComplete2 += value; } remove { _navigateComplete2 -= value; } }
        event EventHandler<documentCompleteEventArgs> api.IWebBrowserCtrl.DocumentComplete { add { HookIeStyleEvents(); _documentComplete += value; } remove { _documentComplete -= value; } }
        event EventHandler<navigateErrorEventArgs> api.IWebBrowserCtrl.NavigateError { add { HookIeStyleEvents(); _navigateError += value; } remove { _navigateError -= value; } }
        event EventHandler<newWindow3EventArgs> api.IWebBrowserCtrl.NewWindow3 { add { HookIeStyleEvents(); _newWindow3 += value; } remove { _newWindow3 -= value; } }
        event EventHandler<fileDownloadEventArgs> api.IWebBrowserCtrl.FileDownloadEx { add { HookIeStyleEvents(); _fileDownloadEx += value; } remove { _fileDownloadEx -= value; } }
        event EventHandler<titleChangeEventArgs> api.IWebBrowserCtrl.TitleChange { add { HookIeStyleEvents(); _titleChange += value; } remove { _titleChange -= value; } }
        event EventHandler<setSecureLockIconEventArgs> api.IWebBrowserCtrl.SetSecureLockIcon { add { HookIeStyleEvents(); _setSecureLockIcon += value; } remove { _setSecureLockIcon -= value; } }
        event EventHandler<privacyImpactedStateChangeEventArgs> api.IWebBrowserCtrl.PrivacyImpactedStateChange { add { HookIeStyleEvents(); _privacyImpactedStateChange += value; } remove { _privacyImpactedStateChange -= value; } }
        event EventHandler<windowClosingEventArgs> api.IWebBrowserCtrl.WindowClosing { add { HookIeStyleEvents(); _windowClosing += value; } remove { _windowClosing -= value; } }
        event EventHandler<onScriptErrorEventArgs> api.IWebBrowserCtrl.OnScriptError { add { HookIeStyleEvents(); _onScriptError += value; } remove { _onScriptError -= value; } }
        event EventHandler<onUserZoomChangedEventArgs> api.IWebBrowserCtrl.OnUserZoomChanged { add { HookIeStyleEvents(); _onUserZoomChanged += value; } remove { _onUserZoomChanged -= value; } }
        event EventHandler<MSHtmlEventArgs> api.IWebBrowserCtrl.DocumentKeyUp { add { HookIeStyleEvents(); _documentKeyUp += value; } remove { _documentKeyUp -= value; } }
        event EventHandler<MSHtmlEventArgs> api.IWebBrowserCtrl.DocumentMouseUp { add { HookIeStyleEvents(); _documentMouseUp += value; } remove { _documentMouseUp -= value; } }
        event EventHandler<MSHtmlEventArgs> api.IWebBrowserCtrl.DocumentClick { add { HookIeStyleEvents(); _documentClick += value; } remove { _documentClick -= value; } }
        event EventHandler api.IWebBrowserCtrl.DownloadBegin { add { HookIeStyleEvents(); _downloadBegin += value; } remove { _downloadBegin -= value; } }
        event EventHandler api.IWebBrowserCtrl.DownloadComplete { add { HookIeStyleEvents(); _downloadComplete += value; } remove { _downloadComplete -= value; } }
        event EventHandler api.IWebBrowserCtrl.OnQuit { add { HookIeStyleEvents(); _onQuit += value; } remove { _onQuit -= value; } }
        event EventHandler api.IWebBrowserCtrl.OnUserRefresh { add { HookIeStyleEvents(); _onUserRefresh += value; } remove { _onUserRefresh -= value; } }
        event EventHandler api.IWebBrowserCtrl.OnUserNewWindow { add { HookIeStyleEvents(); _onUserNewWindow += value; } remove { _onUserNewWindow -= value; } }
    }
}
