/*
 * Wraps a Chromium-based Edge web view, hosted through an ActiveX/Windows Forms control, behind
 * the browser-control contract of its base class. Native events for navigation, titles, zoom,
 * crashes, close requests and keys are turned into that contract's events. Scripts and DevTools
 * protocol queries are each run one at a time from their own FIFO list, and the next item starts
 * only when the native "finished" event for the current one arrives. A script injected into every
 * document bridges window.external to a host object and replaces window.open with proxy objects.
 * Those proxies talk to the host through web messages, which OnWebMessageReceived routes to other
 * instances or to cross-browser window stubs. Static fields hold state shared by all instances:
 * captured user agents, environment options, the first web view's dispatcher and the set of open
 * instances.
 */
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.cache;
using dramevel.nw.nwbc.util.cookiestore;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using dramevel.nw.nwbc.util.win32;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Script.Serialization;
using System.Windows.Forms;
using System.Windows.Input;
using System.Windows.Threading;

/*
* IWebBrowserCtrl WPF interface implementation
*/

namespace dramevel.nw.nwbc.browser.edge
{
    /// <summary>
    /// Adapts one native Edge control instance. It implements cookie access, remote key-gesture
    /// forwarding, screen capture and the window-stub protocol, so that windows opened by page
    /// script in this instance or in another browser can post messages, call methods and set
    /// locations on each other by window name.
    /// </summary>
    public class EdgeBrowserCtrl : SapBrowser, ICookieProvider, IRemoteInputGestureTransmitter, IScreenCaptureProvider, IWindowStub
    {
        /// <summary>
        /// Runs at document creation in every frame. It wraps the host object window_external so
        /// that page code sees a window.external whose subscribeEvent calls replace window
        /// arguments with undefined. It tracks remote objects passed to watchForRelease and
        /// evaluates whatever scriptReady returns. It then replaces window.open with a
        /// proxy-returning version. The top document registers itself and relays messages between
        /// frames, window proxies and the host, while subframes register with the top document.
        /// Host-side commands such as open_window, dispatch_windowproxy_message and
        /// set_window_location arrive through chrome.webview message listeners.
        /// </summary>
        private const string DefaultScriptToExecuteOnDocumentCreated =
@"console.log('defaultScript called. toplevel = ' + (window == window.top));
var CreateObjectTypedProxy = function(proxy) {return new Proxy({wrapped: proxy}, {get:function(target, property, receiver) {return target.wrapped[property];}, set: function(target, property, value, receiver) {target.wrappedWindow[property] = value;}});};
try{ window.external = CreateObjectTypedProxy(new Proxy(window.top.chrome.webview.hostObjects.sync.window_external, {
     get: function(target, property, receiver) {
       if(property == ""epcm"") return CreateObjectTypedProxy(new Proxy(target.epcm, {
         get: function(target, property, receiver) {
           if (property == ""toString"") { return function() { return target.ToString; }; }
           else if (property == ""subscribeEvent"") {
             return function(nameSpace, name, parA, parB, parC) {
               if (parA == window) parA = undefined;
               if (parB == window) parB = undefined;
               if (parC == window) parC = undefined;
               return target.subscribeEvent(nameSpace, name, parA, parB, parC);
             };
           }
           else if (property == ""subscribeEventReliable"") {
             return function(nameSpace, name, parA, parB, parC) {
               if (parA == window) parA = undefined;
               if (parB == window) parB = undefined;
               if (parC == window) parC = undefined;
               return target.subscribeEventReliable(nameSpace, name, parA, parB, parC);
             };
           }
           return Reflect.get(...arguments);
         }
       }));
       if(property == ""lsapi"") return CreateObjectTypedProxy(target.lsapi);
       if(property == ""DataContext"") return new Proxy(target.DataContext, {
         get: function(target, property, receiver) {
           if (property == ""toString"") { return function() { return target.ToString; }; }
           return Reflect.get(...arguments);
         }
       });
       if (property == ""getPrivateEpcm"") {
         if(typeof this.hasPrivateEpcm == 'undefined') {
           try { private_epcm = window.top.chrome.webview.hostObjects.sync.window_external.getPrivateEpcm(); this.hasPrivateEpcm = true;}
           catch(ex) { this.hasPrivateEpcm = false; }
         }
         if(this.hasPrivateEpcm == true) {
           return function() {
             console.log('NWBC->getPrivateEpcm() called.');
             return private_epcm;
           };
         }
         else return undefined;
       }
       return Reflect.get(...arguments);
     }
   }));
}catch(e){console.log('NWBC: ' + e);}
try{
  if((self == top) && (typeof nwbc_remote_objects == 'undefined')) {
    nwbc_remote_objects = [];
    window.external._options.localRefTracker.internal_watchForRelease = window.external._options.localRefTracker.watchForRelease;
    window.external._options.localRefTracker.watchForRelease = function(object, callback) { nwbc_remote_objects.push(object); this.internal_watchForRelease(object, callback);};
  }
} catch(e){console.log('NWBC: ' + e);}
try{ eval(window.external.scriptReady(location.href,top==self,""edge""));} catch(e){console.log('NWBC: ' + e);}
if(typeof window.openInternal == 'undefined') {
  window.openInternal = window.open;
  nwbc_pending_windowProxies = {};
  if(typeof window.addEventListener != 'undefined' && typeof window.nwbcWindowMessageListeners == 'undefined') {
    window.addEventListenerInternal = window.addEventListener;
    window.nwbcWindowMessageListeners = [];
    window.addEventListener = function(type, listener, useCapture)
    {
      if (type == ""message"")
        this.nwbcWindowMessageListeners.push(listener);
      this.addEventListenerInternal(type, listener, useCapture);
    }
    dispatchMessage = function(message, origin, targetOrigin, sourceWindowId) {
      if(targetOrigin == ""*"" || new URL(targetOrigin).origin == window.location.origin)  {
        try {
          for(i = 0; i < nwbcWindowMessageListeners.length; i++) { nwbcWindowMessageListeners[i]({data: message, origin: origin, source: nwbc_pending_windowProxies[sourceWindowId]});}
        } catch(e){}
      }
    }
  }
try{
   if(self == top) {
      if(window.name == """") window.name = ""EdgeWindow"" + Date.now();
      window.chrome.webview.postMessage({command: 'register_window', name: window.name, location: window.location.href});
      nwbc_pending_windowopens = {};
      nwbc_registered_frames = {};
      window.chrome.webview.addEventListener(""message"", (message) => {
         console.log('Message ' + JSON.stringify(message.data) + ' received from webview.');
         if('open_window' == message.data.command) nwbc_pending_windowopens[message.data.windowName].source.postMessage(message.data, nwbc_pending_windowopens[message.data.windowName].origin);
         if('update_windowproxy_location' == message.data.command || 'update_windowproxy_closed' == message.data.command) {
           if(nwbc_pending_windowopens[message.data.windowName] != undefined) 
             nwbc_pending_windowopens[message.data.windowName].source.postMessage(message.data, nwbc_pending_windowopens[message.data.windowName].origin);
           else
             window.postMessage(message.data, '*');
         }
         if('dispatch_windowproxy_message' == message.data.command) {
           if(typeof nwbc_registered_frames[message.data.targetWindowName] == 'undefined') dispatchMessage(message.data.message, message.data.origin, message.data.targetOrigin, message.data.sourceWindowName);
           else  nwbc_registered_frames[message.data.targetWindowName].postMessage( {command: 'dispatch_windowproxy_message', message: message.data}, '*');
         }
         if('execute_window_method' == message.data.command || 'set_window_location' == message.data.command) {
           if(typeof nwbc_registered_frames[message.data.targetWindowName] == 'undefined') window.postMessage( message.data, '*');
           else  nwbc_registered_frames[message.data.targetWindowName].postMessage( message.data, '*');
         }
      });
      window.addEventListener(""message"", (message) => {
         if('window_opening' == message.data.command) {nwbc_pending_windowopens[message.data.windowName] = {source: message.source, origin: message.origin}; console.log('Message ' + JSON.stringify(message.data) + ' received. (window.top)'); window.chrome.webview.postMessage(message.data);}
         if('register_frame' == message.data.command) {console.log('Message ' + JSON.stringify(message.data) + ' received. (window.top)'); nwbc_registered_frames[message.data.name] = message.source; window.chrome.webview.postMessage(message.data);}
         if('post_windowproxy_message' == message.data.command || 'execute_windowproxy_method' == message.data.command || 'set_windowproxy_location' == message.data.command) {window.chrome.webview.postMessage(JSON.stringify(message.data));}
      });
   }
   else {
     if(window.name == """") window.name = ""EdgeFrame"" + Date.now();
     window.top.postMessage({ command: 'register_frame', name: window.name, location: window.location.href}, ""*"");
   }   window.addEventListener(""message"", (message) => {
      console.log('Message ' + JSON.stringify(message.data) + ' received. (' + window.name + ')');
      if('open_window' == message.data.command && nwbc_pending_windowProxies[message.data.windowName] != undefined) {
         var newWindow = (typeof message.data.features != 'undefined') ? openInternal(message.data.url, message.data.windowName, message.data.features) : openInternal(message.data.url, message.data.windowName);
         nwbc_pending_windowProxies[message.data.windowName].wrappedWindow = newWindow;
      }
      if('dispatch_windowproxy_message' == message.data.command) {
         dispatchMessage(message.data.message.message, message.data.message.origin, message.data.message.targetOrigin, message.data.message.sourceWindowName);
      }
      if('update_windowproxy_location' == message.data.command) {
        if(nwbc_pending_windowProxies[message.data.windowName] != undefined) 
          nwbc_pending_windowProxies[message.data.windowName].location.update(message.data.url);
      }
      if('update_windowproxy_closed' == message.data.command) {
        if(nwbc_pending_windowProxies[message.data.windowName] != undefined) 
          nwbc_pending_windowProxies[message.data.windowName].closed = true;
      }
      if('execute_window_method' == message.data.command) {
        if('reload' == message.data.method) window.location.reload();
        else  window[message.data.method]();
      }
      if('set_window_location' == message.data.command) {
        if(message.data.noHistory) window.location.replace(message.data.url);
        else  window.location.href = message.data.url;
      }
   });
   nwbc_messagereceiver_unloading = false;
   window.addEventListener(""unload"", (event) => {nwbc_messagereceiver_unloading = true});
} catch(e){}
  function LocationHandler(windowName) {
    this.windowName = windowName;
    this.get = function(target, property, receiver) {
      var handler = this;
      if(property == 'assign') { return function(url) { handler.OnLocationChanged(target, url);}}
      else if(property == 'reload') { return function(url) { window.top.postMessage({ command: 'execute_windowproxy_method', method: ""reload"", targetWindowName: handler.windowName}, ""*"");}}
      else if(property == 'replace') { return function(url) { handler.OnLocationChanged(target, url, true);}}
      else if(property == 'update') return function(url) { target.href = url;}
      else if(property == 'toString') return function() { return target.href;}
      else if(property == 'ancestorOrigins') return [];
      else return target[property];  
    };
    this.set = function(target, property, value, receiver){
      target[property] = value;
      this.OnLocationChanged(target);
    };
    this.OnLocationChanged = function(target, url, noHistory) {
      if(typeof(url) != ""undefined"") {
        try{ target.href = new URL(url, window.location.href);}
        catch(e) {}
      }
      window.top.postMessage({ command: 'set_windowproxy_location', url: target.href, targetWindowName: this.windowName, noHistory: (noHistory == true)}, ""*"");
    };
  }
  function WindowProxyHandler() {
    this.set = function(target, property, value, receiver){
      if(property == 'location') { 
        if(typeof(value.href) != ""undefined"")
          target.location.href = value.href;
        else {
          try { target.location.href = new URL(value); }
          catch(e) { target.location.href = new URL(value, target.location.href); }
        }
      }
      else target[property] = value;
    };
  }
  function WindowProxy(windowName, opener, url) {
    this.blur = function() { window.top.postMessage({ command: 'execute_windowproxy_method', method: ""blur"", targetWindowName: this.name}, ""*"");};
    this.close = function() { window.top.postMessage({ command: 'execute_windowproxy_method', method: ""close"", targetWindowName: this.name}, ""*""); this.closeRequested = true;};
    this.closed = false;
    this.focus = function() { window.top.postMessage({ command: 'execute_windowproxy_method', method: ""focus"", targetWindowName: this.name}, ""*"");};
    this.location = new Proxy(url, new LocationHandler(windowName));
    this.name = windowName;
    this.opener = opener;
    this.postMessage = function(message, targetOrigin) { window.top.postMessage({ command: 'post_windowproxy_message', message: message, targetOrigin: targetOrigin, origin: window.location.href, targetWindowName: this.name, sourceWindowName: window.name}, ""*"");};
    this.parent = this;
    this.self = this;
    this.top = this;
    this.window = this;
  }
  window.open = function(url, windowName, features){
    if(typeof windowName == 'undefined') { windowName = ""ChildWindow"" + Date.now()};
    if((typeof url == 'undefined') || (url == """")) { url = ""about:blank"" };
    try{url = new URL(url, window.location.href);} catch(e) {};
    var startUrl = url.href;
    window.top.postMessage({ command: 'window_opening', url: url.href, windowName: windowName, features: features, referer: location.href, unloading: nwbc_messagereceiver_unloading, openerName: window.name }, ""*"");
      
      
      
      var newWindowProxy = new Proxy(
      {
        wrappedWindow: new Proxy(new WindowProxy(windowName, window, url), new WindowProxyHandler())
      }, 
      {
      get: function(target, property, receiver) {
        if(property == 'window') return target.wrappedWindow;
        if(property == 'wrappedWindow') return target.wrappedWindow;
        if(typeof(target.wrappedWindow[property]) == 'function') return function() { return target.wrappedWindow[property](...arguments);};
        return target.wrappedWindow[property];
      },
      set: function(target, property, value, receiver) {
        if(property == 'wrappedWindow')
        {
          if(target.wrappedWindow.location.href != startUrl) value.location.href = target.wrappedWindow.location.href;
          if(typeof target.wrappedWindow.closeRequested != 'undefined') value.close();
          target.wrappedWindow = value;
        }
        else target.wrappedWindow[property] = value;
        return true;
      }
    });
    nwbc_pending_windowProxies[windowName] = newWindowProxy;
    return newWindowProxy;
  };
};
";

        /// <summary>
        /// Collects every link element whose rel contains "icon" (case-insensitive) into a JSON
        /// string of the form {"favicons":[...]}. Because the JSON.stringify call is the last
        /// expression, it is the value of the evaluated script, which ScanDocumentForFavicon
        /// receives as a quoted string.
        /// </summary>
        private const string ScanAllFavIconsScript = "var favIconLinks = [];\nvar links = document.getElementsByTagName('link');\nfor(var i = 0; i < links.length; i++) {\n  if((links[i].rel.toLowerCase() == 'icon') || (links[i].rel.toLowerCase().indexOf('icon') >= 0)) {\n    favIconLinks.push({\"rel\": links[i].rel, \"href\": links[i].href, \"type\": links[i].type, \"sizes\": links[i].sizes});\n  }\n}\nJSON.stringify({\"favicons\": favIconLinks})";

        /// <summary>
        /// Exposes the wrapped native control itself, the same object that Control returns.
        /// </summary>
        public override object ActiveX
        {
            get
            {
                return _edgeControl;
            }
        }

        public override string BrowserEngine
        {
            get
            {
                return "Edge@Chromium";
            }
        }

        /// <summary>
        /// Falls back to "unknown" when the control or its reported version string is null.
        /// </summary>
        public override string BrowserVersion
        {
            get
            {
                return _edgeControl?.BrowserVersionString ?? "unknown";
            }
        }

        /// <summary>
        /// Any exception thrown while reading the native flag is swallowed and reported as "cannot
        /// go back", so callers polling this property do not fail on a control that is unusable.
        /// </summary>
        public override bool CanGoBack
        {
            get
            {
                try
                {
                    return _edgeControl.canGoBack;
                }
                catch (Exception) { return false; }
            }
        }

        public override Object Control
        {
            get
            {
                return _edgeControl;
            }
        }

        public override IWebDebugTools DebugTools
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// The getter reports false regardless of whether a devtools window is open. Assigning true
        /// opens the devtools window, and assigning false does nothing.
        /// </summary>
        public override bool DisplayDeveloperTools
        {
            get
            {
                return false;
            }
            set
            {
                if (value)
                    _edgeControl.OpenDevtoolsWindow();
            }
        }

        public override bool DisplaySearchBar
        {
            get
            {
                return false;
            }
        }

        public override double DpiScaleFactor { get; set; }

        public override FontSize FontSize
        {
            set
            {
            }
        }

        public override object JavascriptObject
        {
            get { return null; }
        }

        public override List<SearchFeatures> SearchFeatures
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Maps a URL to the abort message that a NavigationStarting handler supplied.
        /// OnNavigationStarting adds an entry, and IsBlockedByWhiteList consumes it once to serve
        /// the message as a page. If a URL is already present, the first message is kept.
        /// </summary>
        private Dictionary<string, string> _blockedNavigations = new Dictionary<string, string>();

        /// <summary>
        /// Keyed by the initial URL of a window being opened by page script, usually a unique
        /// about:blank?dt= placeholder. A true Key marks a cancelled opening. A non-null Value is
        /// the control whose web view should host the new window. OnNewWindowRequested reads the
        /// entry and removes it.
        /// </summary>
        private Dictionary<string, KeyValuePair<bool, EdgeBrowserCtrl>> _openingWindows = new Dictionary<string, KeyValuePair<bool, EdgeBrowserCtrl>>();

        /// <summary>
        /// Holds named windows whose new control exists but whose web view has not been created
        /// yet. The value starts as null and receives the latest URL if page script opens the same
        /// name again in the meantime.
        /// </summary>
        private Dictionary<string, string> _openingWindowNames = new Dictionary<string, string>();

        /// <summary>
        /// Holds frame URLs announced by OnNavigationStarting. OnWebResourceRequested checks each
        /// one once for a cross-domain origin and then removes it.
        /// </summary>
        private HashSet<string> _pendingFrameNavigations = new HashSet<string>();

        /// <summary>
        /// FIFO of DevTools/cookie queries for this control. The head entry is the one currently
        /// running, and OnQueryFinished completes it and then starts the next one.
        /// </summary>
        private List<Query> _queuedQueries = new List<Query>();

        /// <summary>
        /// FIFO of scripts awaiting results. The head entry is executing, and OnScriptFinished
        /// completes it and then executes the next source.
        /// </summary>
        private List<Script> _queuedScripts = new List<Script>();

        private string _scriptToExecuteOnDocumentCreated = DefaultScriptToExecuteOnDocumentCreated;

        /// <summary>
        /// True when the native control already holds the current document-creation script. The
        /// ScriptToExecuteOnDocumentCreated setter sets it to false, and the next navigation start
        /// pushes the script and sets it back to true.
        /// </summary>
        private bool _scriptToExecuteOnDocumentCreatedCommitted = true;

        /// <summary>
        /// Stays true until the first navigation completes. While it is true, a navigation start
        /// does not raise NavigationStarting, and the first completion is swallowed without raising
        /// any events.
        /// </summary>
        private bool _unNavigated = true;

        /// <summary>
        /// Prefix and suffix fragments that the WindowName and OpenerName setters wrap around the
        /// default script. Each is empty when its name is unset.
        /// </summary>
        private string _windowNameScript = "";
        private string _openerProxyScript = "";

        /// <summary>
        /// A different value marks the script as uncommitted. It reaches the native control only at
        /// the next navigation start, so it affects the next document and not the current one.
        /// </summary>
        public string ScriptToExecuteOnDocumentCreated
        {
            get
            {
                return _scriptToExecuteOnDocumentCreated;
            }
            set
            {
                if (value != _scriptToExecuteOnDocumentCreated)
                {
                    _scriptToExecuteOnDocumentCreated = value;
                    _scriptToExecuteOnDocumentCreatedCommitted = false;
                }
            }
        }

        /// <summary>
        /// Holds the window.external object registered by SetExternal. It is null when none was
        /// given or when the given object is not an IWindowExternal.
        /// </summary>
        internal IWindowExternal WindowExternal
        {
            get
            {
                return _external;
            }
        }

        /*
        * IWebBrowserCtrl events
        */
        public override event EventHandler<IWebResourceEventArgs> FaviconUrlChanged;

        public override event EventHandler<INavigationStartingEventArgs> NavigationStarting;

        public override event EventHandler<IWebResourceEventArgs> NavigationCompleted;

        public override event EventHandler<IDomContentLoadedEventArgs> DomContentLoaded;

        public override event EventHandler<ICancellableEventArgs> Closing;

        public override event EventHandler<EventArgs> InstanceCrashed;

        public override event EventHandler<INavigationFailedEventArgs> NavigationFailed;

        public override event EventHandler<INewWindowRequestedEventArgs> NewWindowRequested;

        public override event EventHandler<IRefreshEventArgs> UserRefresh;

        public override event EventHandler<EventArgs> UserNewWindow;

        public override event EventHandler<IFileDownloadEventArgs> FileDownload;

        public override event EventHandler<IWebResourceEventArgs> ScriptObjectAvailable;

        public override event EventHandler<IBasicAuthenticationRequestedEventArgs> BasicAuthenticationRequested;

        public override event EventHandler<IResourceDownloadEventArgs> ResourceDownloadStarting;

        public override event EventHandler<IResourceDownloadEventArgs> ResourceDownloaded;

        public override event EventHandler<ITabOutEventArgs> UserTabOut;

        public override event EventHandler<IOpenUrlWithTargetDispositionEventArgs> OpenUrlWithTargetDisposition;

        public override event EventHandler<ICertificateIssueEventArgs> CertificateIssue;

        public override event EventHandler<EventArgs> JsBeforeUnload;

        public override event EventHandler<ISearchMatchCountEventArgs> MatchCountChanged;

        public override event EventHandler<ISearchSelectionChangedEventArgs> SelectionChanged;

        /*
        * Control specific events
        */
        public event System.EventHandler<EventArgs> WebViewCreated;

        /// <summary>
        /// Carries key combinations that the web view reported as accelerators, converted to WPF
        /// gestures by OnAcceleratorKeyPressed.
        /// </summary>
        public event EventHandler<InputGestureEventArgs> RemoteInputGesture;

        public event EventHandler<EventArgs> MenuShortcut;

        public event EventHandler<EventArgs> UiBlocked;

        public event EventHandler<EventArgs> UiUnblocked;

        public event EventHandler<EventArgs> UserInteraction;

        /*
        * Public static members
        */
        public static HashSet<EdgeBrowserCtrl> OpenEdgeInstances = new HashSet<EdgeBrowserCtrl>();

        /*
        * Internal members and constructor
        */
        readonly private static DateTime Epoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        /// <summary>
        /// Both user-agent values are captured once per process, from the first document request
        /// that carries a user-agent header. The patched value has a client marker inserted before
        /// the first closing parenthesis.
        /// </summary>
        private static string __originalUserAgent;
        private static string __patchedUserAgent;

        /// <summary>
        /// These three values are set by SetEnvironmentOptions and read when a web view environment
        /// is created. They therefore only affect web views created after that call.
        /// </summary>
        private static string __browserExecutableFolder;

        /// <summary>
        /// Dispatcher of the thread on which the first web view was created. RunOrBeginRun marshals
        /// queue operations onto it.
        /// </summary>
        private static Dispatcher __dispatcher = null;

        /// <summary>
        /// When true, extra request filters are installed and non-document requests can be vetoed
        /// through ResourceDownloadStarting.
        /// </summary>
        private static bool __isHttpSecurityCheckEnabled = false;

        private static string __edgeUiLanguage;

        /// <summary>
        /// Set when the last open instance's native control is disposed. The next navigation start
        /// in any instance re-sends the provider's session cookies through Network.setCookies and
        /// clears the flag.
        /// </summary>
        private static bool __sessionCookiesLost = false;

        /// <summary>
        /// Tracks whether the patched user agent is currently in force for this control through
        /// Network.setUserAgentOverride.
        /// </summary>
        private bool _appliedPatchedUseragent = false;

        /// <summary>
        /// Ensures that the DevTools dialog events are registered and Page.enable is sent at most
        /// once per instance.
        /// </summary>
        private bool _beforeUnloadEventsRegistered = false;

        /// <summary>
        /// Set while a beforeunload dialog opened during TryLeavePage is showing, so that only the
        /// closing of that dialog is evaluated.
        /// </summary>
        private bool _beforeUnloadOpened = false;

        /// <summary>
        /// Makes the cleanup in OnAxControlDisposed run only once, even if the Disposed event is
        /// raised again.
        /// </summary>
        private bool _cleanedUpAfterEdgeControlDisposed = false;

        /// <summary>
        /// Set by a script-initiated close request and reset by the next navigation start. It lets
        /// TryLeavePage report success at once.
        /// </summary>
        private bool _closingByScript = false;

        /// <summary>
        /// Set once by OnProcessFailed. Deferred callbacks check it before touching the native
        /// control, and UnregisterEvents skips its work while it is set.
        /// </summary>
        private bool _crashed = false;

        /// <summary>
        /// Callback of the current TryLeavePage call. It receives true when about:blank finishes
        /// loading while leaving, and false when the user rejects the beforeunload dialog.
        /// </summary>
        private Action<bool> _completedCallback = null;

        /// <summary>
        /// The last captured image, and an unstarted task that returns it. The task is started when
        /// a capture arrives, when a capture fails, or when the native control is disposed.
        /// </summary>
        private Image _currentScreenCapture = null;

        private Task<Image> _currentScreenCaptureTask = null;

        private bool _disposed = false;

        private AxEdgeAxControl.AxEdgeControl _edgeControl = null;

        private IWindowExternal _external = null;

        private bool _hideNwbcInUserAgent = false;

        /// <summary>
        /// True from TryLeavePage until the leave completes or is rejected. While it is true,
        /// about:blank completions and titles are treated as the leave itself.
        /// </summary>
        private bool _leaving = false;

        /// <summary>
        /// Absolute URI of the current top-level navigation. Frame requests are compared against
        /// its scheme, host and port.
        /// </summary>
        private Uri _pendingToplevelNavigation = null;

        /// <summary>
        /// Set by Navigate(INavigateData) and consumed by the first document request for the same
        /// URL, which receives its POST body and extra headers.
        /// </summary>
        private INavigateData _pendingTopLevelNavData = null;

        /// <summary>
        /// The URL a popup must finally load after its about:blank?dt= placeholder. It also serves
        /// as the displayed title while the placeholder is shown.
        /// </summary>
        private String _startUrl = null;

        /// <summary>
        /// Request filters are added only once, at this control's first navigation start.
        /// </summary>
        private bool _urlFilterSet = false;

        private string _windowName;

        private string _openerName;

        /// <summary>
        /// Creates the native control and hooks all of its events before any web view exists, so
        /// that environment creation and web view creation are observed.
        /// </summary>
        public EdgeBrowserCtrl()
        {
            // Footprint opens a trace scope for the Browser ambit that lasts until the end of the
            // using block.
            using (new Footprint<Ambits.Browser>())
            {
                _edgeControl = new AxEdgeAxControl.AxEdgeControl();
                RegisterEvents();
                // apply default to use function respecting derivation in this class
                ScriptToExecuteOnDocumentCreated = DefaultScriptToExecuteOnDocumentCreated;
            }
        }

        /// <summary>
        /// Subscribes every native event. Disposed is also subscribed here but is not removed by
        /// UnregisterEvents, so OnAxControlDisposed still runs when Dispose disposes the native
        /// control.
        /// </summary>
        private void RegisterEvents()
        {
            using (new Footprint<Ambits.Browser>())
            {
                _edgeControl.OnNavigationStarting += new AxEdgeAxControl.IEdgeControlEvents_OnNavigationStartingEventHandler(OnNavigationStarting);
                _edgeControl.OnContentLoading += new AxEdgeAxControl.IEdgeControlEvents_OnContentLoadingEventHandler(OnContentLoading);
                _edgeControl.OnCreatingWebViewEnvironment += new AxEdgeAxControl.IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler(OnCreatingWebViewEnvironment);
                _edgeControl.OnDocumentTitleChanged += new AxEdgeAxControl.IEdgeControlEvents_OnDocumentTitleChangedEventHandler(OnDocumentTitleChanged);
                _edgeControl.OnErrorInAsyncTask += new AxEdgeAxControl.IEdgeControlEvents_OnErrorInAsyncTaskEventHandler(OnErrorInAsyncTask);
                _edgeControl.OnNavigationComplete += new AxEdgeAxControl.IEdgeControlEvents_OnNavigationCompleteEventHandler(OnNavigationComplete);
                _edgeControl.OnNewWindowRequested += new AxEdgeAxControl.IEdgeControlEvents_OnNewWindowRequestedEventHandler(OnNewWindowRequested);
                _edgeControl.OnProcessFailed += new AxEdgeAxControl.IEdgeControlEvents_OnProcessFailedEventHandler(OnProcessFailed);
                _edgeControl.OnScriptFinished += new AxEdgeAxControl.IEdgeControlEvents_OnScriptFinishedEventHandler(OnScriptFinished);
                _edgeControl.OnWebMessageReceived += new AxEdgeAxControl.IEdgeControlEvents_OnWebMessageReceivedEventHandler(OnWebMessageReceived);
                _edgeControl.OnWebViewCreated += new System.EventHandler(OnWebViewCreated);
                _edgeControl.OnZoomFactorChanged += new AxEdgeAxControl.IEdgeControlEvents_OnZoomFactorChangedEventHandler(OnZoomFactorChanged);
                _edgeControl.OnQueryFinished += new AxEdgeAxControl.IEdgeControlEvents_OnQueryFinishedEventHandler(OnQueryFinished);
                _edgeControl.OnWebResourceRequested += new AxEdgeAxControl.IEdgeControlEvents_OnWebResourceRequestedEventHandler(OnWebResourceRequested);
                _edgeControl.OnDevtoolsEvent += new AxEdgeAxControl.IEdgeControlEvents_OnDevtoolsEventEventHandler(OnDevtoolsEvent);
                _edgeControl.OnAcceleratorKeyPressed += new AxEdgeAxControl.IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler(OnAcceleratorKeyPressed);
                _edgeControl.OnMenuShortcut += new System.EventHandler(OnMenuShortcut);
                _edgeControl.OnUserRefresh += new System.EventHandler(OnUserRefresh);
                _edgeControl.OnScreenCaptured += new AxEdgeAxControl.IEdgeControlEvents_OnScreenCapturedEventHandler(OnScreenCaptured);
                _edgeControl.OnWindowCloseRequested += new System.EventHandler(OnWindowCloseRequested);
                _edgeControl.Disposed += new System.EventHandler(OnAxControlDisposed);
            }
        }

        /// <summary>
        /// Removes the native handlers. Removing with freshly created delegates works because
        /// delegate equality compares the target and the method.
        /// </summary>
        private void UnregisterEvents()
        {
            using (new Footprint<Ambits.Browser>())
            {
                // After a process failure, no handler is removed.
                if (!_crashed)
                {
                    _edgeControl.OnNavigationStarting -= new AxEdgeAxControl.IEdgeControlEvents_OnNavigationStartingEventHandler(OnNavigationStarting);
                    _edgeControl.OnContentLoading -= new AxEdgeAxControl.IEdgeControlEvents_OnContentLoadingEventHandler(OnContentLoading);
                    _edgeControl.OnCreatingWebViewEnvironment -= new AxEdgeAxControl.IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler(OnCreatingWebViewEnvironment);
                    _edgeControl.OnDocumentTitleChanged -= new AxEdgeAxControl.IEdgeControlEvents_OnDocumentTitleChangedEventHandler(OnDocumentTitleChanged);
                    _edgeControl.OnErrorInAsyncTask -= new AxEdgeAxControl.IEdgeControlEvents_OnErrorInAsyncTaskEventHandler(OnErrorInAsyncTask);
                    _edgeControl.OnNavigationComplete -= new AxEdgeAxControl.IEdgeControlEvents_OnNavigationCompleteEventHandler(OnNavigationComplete);
                    _edgeControl.OnNewWindowRequested -= new AxEdgeAxControl.IEdgeControlEvents_OnNewWindowRequestedEventHandler(OnNewWindowRequested);
                    _edgeControl.OnProcessFailed -= new AxEdgeAxControl.IEdgeControlEvents_OnProcessFailedEventHandler(OnProcessFailed);
                    _edgeControl.OnScriptFinished -= new AxEdgeAxControl.IEdgeControlEvents_OnScriptFinishedEventHandler(OnScriptFinished);
                    _edgeControl.OnWebMessageReceived -= new AxEdgeAxControl.IEdgeControlEvents_OnWebMessageReceivedEventHandler(OnWebMessageReceived);
                    _edgeControl.OnWebViewCreated -= new System.EventHandler(OnWebViewCreated);
                    _edgeControl.OnZoomFactorChanged -= new AxEdgeAxControl.IEdgeControlEvents_OnZoomFactorChangedEventHandler(OnZoomFactorChanged);
                    _edgeControl.OnQueryFinished -= new AxEdgeAxControl.IEdgeControlEvents_OnQueryFinishedEventHandler(OnQueryFinished);
                    _edgeControl.OnWebResourceRequested -= new AxEdgeAxControl.IEdgeControlEvents_OnWebResourceRequestedEventHandler(OnWebResourceRequested);
                    _edgeControl.OnDevtoolsEvent -= new AxEdgeAxControl.IEdgeControlEvents_OnDevtoolsEventEventHandler(OnDevtoolsEvent);
                    _edgeControl.OnAcceleratorKeyPressed -= new AxEdgeAxControl.IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler(OnAcceleratorKeyPressed);
                    _edgeControl.OnMenuShortcut -= new System.EventHandler(OnMenuShortcut);
                    _edgeControl.OnUserRefresh -= new System.EventHandler(OnUserRefresh);
                    _edgeControl.OnScreenCaptured -= new AxEdgeAxControl.IEdgeControlEvents_OnScreenCapturedEventHandler(OnScreenCaptured);
                    _edgeControl.OnWindowCloseRequested -= new System.EventHandler(OnWindowCloseRequested);
                }
            }
        }

        /// <summary>
        /// Converts a Win32 virtual key and Windows Forms modifier flags into a WPF KeyGesture and
        /// raises RemoteInputGesture. For example, Ctrl+Shift+T arrives with Control and Shift set
        /// and becomes a gesture of T with ModifierKeys.Control and ModifierKeys.Shift.
        /// </summary>
        private void OnAcceleratorKeyPressed(object sender, AxEdgeAxControl.IEdgeControlEvents_OnAcceleratorKeyPressedEvent e)
        {
            uint virtualKey = e.virtualKey;
            // The native modifier value is read with the Windows Forms Keys bit layout, so only
            // the Alt, Control and Shift bits are carried over.
            Keys modifiers = (Keys)e.modifiers;
            ModifierKeys modifierKeys = ModifierKeys.None;

            if (modifiers.HasFlag(Keys.Alt))
                modifierKeys = modifierKeys | ModifierKeys.Alt;
            if (modifiers.HasFlag(Keys.Control))
                modifierKeys = modifierKeys | ModifierKeys.Control;
            if (modifiers.HasFlag(Keys.Shift))
                modifierKeys = modifierKeys | ModifierKeys.Shift;

            try
            {
                // KeyGesture rejects some key/modifier combinations with NotSupportedException.
                // That case is caught below, and the gesture is dropped without raising the event.
                KeyGesture gesture = new KeyGesture(KeyInterop.KeyFromVirtualKey((int)virtualKey), modifierKeys);
                InputGestureEventArgs igea = new InputGestureEventArgs() { InputGesture = gesture };
                this.RemoteInputGesture?.Invoke(this, igea);
            }
            catch (NotSupportedException)
            {
                // too many modifiers or KeyGesture conversion not possible
            }
        }

        /// <summary>
        /// Runs whenever the native control is disposed, whether through Dispose or in some other
        /// way. The first block marks this wrapper as disposed when disposal did not go through
        /// Dispose. The second block releases shared and pending state exactly once.
        /// </summary>
        private void OnAxControlDisposed(object sender, EventArgs e)
        {
            if (!_disposed)
            {
                Canvas = null;
                _disposed = true;
            }

            if (!_cleanedUpAfterEdgeControlDisposed)
            {
                _cleanedUpAfterEdgeControlDisposed = true;

                // Removing the instance from the shared set stops it from being found by name in
                // OnWindowOpening. If it was the last instance, session cookies are flagged for
                // restoration at the next navigation start.
                OpenEdgeInstances.Remove(this);
                if(OpenEdgeInstances.Count == 0)
                {
                    __sessionCookiesLost = true;
                }

                // start outstanding screen capture task
                if (_currentScreenCaptureTask != null && !_currentScreenCaptureTask.IsCompleted)
                {
                    // Starting the pending task lets anyone awaiting CaptureScreen resume. They
                    // receive null when no capture arrived.
                    _currentScreenCaptureTask.Start();
                }
                // Every queued query fails with a message, so chained callbacks, such as those of
                // GetDocumentTextAsync, still complete their tasks.
                while (_queuedQueries.Count > 0)
                {
                    _queuedQueries[0].Finished(false, "EdgeBrowserCtrl was disposed.");
                    _queuedQueries.RemoveAt(0);
                }
            }
        }

        /// <summary>
        /// Switches the user-agent override for the page being loaded, through a queued DevTools
        /// query. It relies on __patchedUserAgent having been captured by OnWebResourceRequested,
        /// which runs before this event. Hiding the marker while the patch is in force restores the
        /// original agent. Showing it while the patch is not yet in force applies the patched
        /// agent.
        /// </summary>
        private void OnContentLoading(object sender, AxEdgeAxControl.IEdgeControlEvents_OnContentLoadingEvent e)
        {
            // Patch user agent
            if (__patchedUserAgent != null)
            {
                // Remove SAP NetWeaverBusinessClient
                if (_hideNwbcInUserAgent && _appliedPatchedUseragent)
                {
                    new Query(() =>
                    {
                        _edgeControl.QueryDevToolsProtocol("Network.setUserAgentOverride", "{\"userAgent\": \"" + __originalUserAgent + "\"}");
                    },
                    (success, result) =>
                    {
                        _appliedPatchedUseragent = false;
                    }
                    ).Submit(_queuedQueries);
                }
                // Add SAP NetWeaverBusinessClient (the patch is not applied to the first OnContentLoading event, thus apply it to second OnContentLoading)
                else if (!_hideNwbcInUserAgent && !_appliedPatchedUseragent)
                {
                    new Query(() =>
                    {
                        _edgeControl.QueryDevToolsProtocol("Network.setUserAgentOverride", "{\"userAgent\": \"" + __patchedUserAgent + "\"}");
                    },
                    (success, result) =>
                    {
                        _appliedPatchedUseragent = true;
                    }
                    ).Submit(_queuedQueries);
                }
            }
        }

        /// <summary>
        /// Fills the web view environment options from the static settings before the runtime
        /// starts. Null settings leave the native defaults in place, and the user data folder
        /// always comes from the cache manager.
        /// </summary>
        private void OnCreatingWebViewEnvironment(object sender, AxEdgeAxControl.IEdgeControlEvents_OnCreatingWebViewEnvironmentEvent e)
        {
            // Workaround for WebView2 runtime failing to start when using DevExpress windows by adding empty dllDirectory.
            Native.SetDllDirectory("");
            if (__browserExecutableFolder != null)
            {
                e.browserExecutableFolder = __browserExecutableFolder;
            }
            if (__edgeUiLanguage != null)
            {
                e.language = __edgeUiLanguage;
            }
            e.userDataFolder = CacheManagerFactory.InitEdgeCache();
        }

        /// <summary>
        /// Only runs while a TryLeavePage is in progress. It watches for the beforeunload dialog
        /// that the about:blank navigation can trigger. If that dialog closes with result false,
        /// the user chose to stay, so the leave ends and the callback receives false. If it is
        /// accepted, the navigation continues and OnNavigationComplete reports true.
        /// </summary>
        private void OnDevtoolsEvent(object sender, AxEdgeAxControl.IEdgeControlEvents_OnDevtoolsEventEvent e)
        {
            if (!_leaving)
            {
                return;
            }
            if (e.eventName == "Page.javascriptDialogOpening")
            {
                JavaScriptSerializer js = new JavaScriptSerializer();
                Dictionary<string, object> dictParams = js.DeserializeObject(e.eventParamsAsJson) as Dictionary<string, object>;
                if (dictParams != null)
                {
                    string type = dictParams["type"] as string;
                    if (type == "beforeunload")
                    {
                        _beforeUnloadOpened = true;
                    }
                }
            }
            else if (e.eventName == "Page.javascriptDialogClosed")
            {
                // A dialog closing without a preceding beforeunload opening, such as an alert, is
                // ignored.
                if (!_beforeUnloadOpened)
                {
                    return;
                }
                _beforeUnloadOpened = false;
                JavaScriptSerializer js = new JavaScriptSerializer();
                Dictionary<string, object> dictParams = js.DeserializeObject(e.eventParamsAsJson) as Dictionary<string, object>;

                if (dictParams != null && !(bool)dictParams["result"])
                {
                    _leaving = false;
                    _completedCallback(false);
                }
            }
        }

        private void OnDocumentTitleChanged(object sender, AxEdgeAxControl.IEdgeControlEvents_OnDocumentTitleChangedEvent e)
        {
            using (new Footprint<Ambits.Browser>())
            {
                String newTitle = e.newTitle;
                String resPathExe = "res.nwbc.exe";
                if (newTitle.StartsWith(resPathExe))
                {
                    newTitle = "res://" + newTitle.Substring(resPathExe.Length);
                }
                if (newTitle.StartsWith("about:blank?dt="))
                {
                    if (_startUrl.IsSet())
                    {
                        newTitle = _startUrl;
                    }
                    else
                    {
                        newTitle = "about:blank";
                    }
                }
                // While leaving, the blank page's title is ignored, so the title of the page being
                // left stays visible.
                if (_leaving && newTitle == "about:blank")
                {
                    return;
                }
                DocumentTitle = newTitle;
            }
        }

        private void OnErrorInAsyncTask(object sender, AxEdgeAxControl.IEdgeControlEvents_OnErrorInAsyncTaskEvent e)
        {
            if (e.task == "CapturePreview")
            {
                if (_currentScreenCaptureTask != null && !_currentScreenCaptureTask.IsCompleted)
                {
                    _currentScreenCaptureTask.Start();
                }
                Log<Ambits.Browser>.Verbose("Error in native EdgeControl when capturing screenshot.");
            }
            else
            {
                Log<Ambits.Browser>.Error("Error in native EdgeControl when calling ", e.task, "(): ", Marshal.GetExceptionForHR(e.hresult)?.Message ?? "Hresult = " + e.hresult);
            }
        }

        private void OnMenuShortcut(object sender, EventArgs e)
        {
            this.MenuShortcut?.Invoke(this, new EventArgs());
        }

        /// <summary>
        /// Handles each completed navigation. An about:blank completion while leaving confirms the
        /// leave. A popup placeholder moves on to its real start URL. The very first completion is
        /// swallowed. Any other completion publishes its success or failure. In every path except
        /// the placeholder redirect, the busy flag, the security level and the opener's location
        /// are updated afterwards.
        /// </summary>
        private void OnNavigationComplete(object sender, AxEdgeAxControl.IEdgeControlEvents_OnNavigationCompleteEvent e)
        {
            using (new Footprint<Ambits.Browser>())
            {
                String actualUrl = _edgeControl.Source;
                if (_leaving && actualUrl == "about:blank")
                {
                    // The callback is posted rather than invoked, so it runs after this native
                    // event handler has returned.
                    _edgeControl.BeginInvoke(new Action(() =>
                    {
                        _completedCallback(true);
                    }
                    ));
                }
                else
                {
                    // A popup created by OnWindowOpening first shows a unique about:blank?dt=
                    // placeholder. When that placeholder completes, the stored start URL is loaded
                    // once and then cleared, so the next completion takes the normal path.
                    if (actualUrl.StartsWith("about:blank?dt=") && Opener != null && _startUrl.IsSet())
                    {
                        String url = _startUrl;
                        _startUrl = null;
                        _unNavigated = false;

                        // If the start URL is about:blank itself, the placeholder already shows it
                        // and no second navigation is made.
                        if (url != "about:blank")
                        {
                            Navigate(url);
                        }
                        return;
                    }
                    if (_unNavigated)
                    {
                        _unNavigated = false;
                        return;
                    }
                    if (e.isSuccess)
                    {
                        LocationUrl = actualUrl;
                        NavigationCompleted?.Invoke(this, new WebResourceEventArgs(actualUrl, true));
                        DomContentLoaded?.Invoke(this, new DomContentLoadedEventArgs(actualUrl, true, 0, 0, null));
                        // Favicon scanning and the cookie provider's navigation notice only happen
                        // for http and https pages, and only when someone listens for favicon
                        // changes.
                        if (actualUrl.StartsWith("http", StringComparison.InvariantCultureIgnoreCase) && FaviconUrlChanged != null)
                        {
                            EdgeCookieProvider.Instance.OnNavigated();
                            ScanDocumentForFavicon(LocationUrl, true);
                        }
                    }
                    else
                    {
                        NavigationFailed?.Invoke(this, new NavigationFailedEventArgs(_edgeControl.Source, true, e.webErrorStatus));
                    }
                }
                Busy = false;
                SecurityLevel = (actualUrl?.StartsWith("http:") ?? true) ? SecurityEncryptionLevel.Insecure : SecurityEncryptionLevel.Encrypted256Bit;
                if (_openerProxyScript.IsSet())
                {
                    try
                    {
                        // Tells this page where its opener window currently is, so the injected
                        // opener proxy can update its location. A missing opener entry, or a stub
                        // that is not a browser control, throws, and the exception is ignored.
                        OnLocationChanged(((IWebBrowserCtrl)_referencedWindows[OpenerName]).LocationUrl, OpenerName);
                    }
                    catch (Exception) { };
                }
            }
        }

        /// <summary>
        /// Runs before every top-level and frame navigation. The first call installs request
        /// filters, session cookies are restored if they were lost, and the cookie provider is
        /// initialised. The first navigation of the control only commits the injected script. Later
        /// navigations are offered to NavigationStarting, whose handler can let them proceed, block
        /// them with a message, or redirect them.
        /// </summary>
        private void OnNavigationStarting(object sender, AxEdgeAxControl.IEdgeControlEvents_OnNavigationStartingEvent e)
        {
            using (new Footprint<Ambits.Browser>(null, ", Uri=", e.uri, ", Toplevel=", e.isTopLevel))
            {
                _closingByScript = false;
                if (!_urlFilterSet)
                {
                    _edgeControl.AddRequestFilter("*", 1);
                    if (__isHttpSecurityCheckEnabled)
                    {
                        _edgeControl.AddRequestFilter("*", 3);
                        _edgeControl.AddRequestFilter("*", 4);
                        _edgeControl.AddRequestFilter("*", 5);
                        _edgeControl.AddRequestFilter("*", 6);
                    }
                    _urlFilterSet = true;
                }
                // The cookies are queued before any other work in this method, so they are sent
                // ahead of queries submitted later on this control.
                if (__sessionCookiesLost)
                {
                    string cookieJson = EdgeCookieProvider.Instance.GetSessionCookiesAsJson();
                    Query refreshCookiesQuery = new Query(
                        () =>
                        {
                            _edgeControl.QueryDevToolsProtocol("Network.setCookies", cookieJson);
                        },
                        (success, result) =>
                        {
                            Log<Ambits.Browser>.Verbose("Restored Edge session cookies, success=", success);
                        }
                    );
                    refreshCookiesQuery.Submit(_queuedQueries);
                    __sessionCookiesLost = false;
                }
                // Initialize cookie provider since this is called once before navigation
                EdgeCookieProvider.Instance.Initialize(this);
                if (_unNavigated)
                {
                    if (!_scriptToExecuteOnDocumentCreatedCommitted)
                    {
                        _edgeControl.ScriptToExecuteOnDocumentCreated = _scriptToExecuteOnDocumentCreated;
                        _scriptToExecuteOnDocumentCreatedCommitted = true;
                    }
                }
                else
                {
                    NavigateData data = new NavigateData() { Url = e.uri };
                    NavigationStartingEventArgs args = new NavigationStartingEventArgs(data, e.isTopLevel, false);
                    NavigationStarting?.Invoke(this, args);

                    // A cancel that carries an abort message lets the navigation continue.
                    // IsBlockedByWhiteList later answers the document request with the message, so
                    // the user sees it as a page. A cancel without a message stops the navigation
                    // and re-navigates to the handler's NavigationData.
                    if (args.Cancel)
                    {
                        if (args.AbortMessage.IsSet())
                        {
                            // Block navigation by whitelist
                            if (!_blockedNavigations.ContainsKey(e.uri))
                            {
                                _blockedNavigations.Add(e.uri, args.AbortMessage);
                            }
                            return;
                        }
                        else
                        {
                            // trigger async navigation to navigation url
                            e.cancel = true;
                            // The re-navigation is posted so that it starts only after the current
                            // navigation has been cancelled. It is skipped if the control crashed
                            // or was disposed in between.
                            _edgeControl.BeginInvoke(new Action(() =>
                            {
                                if (!_crashed && !_disposed)
                                {
                                    Navigate(args.NavigationData);
                                }
                            }
                            ));
                        }
                    }
                    else
                    {
                        if (!_scriptToExecuteOnDocumentCreatedCommitted)
                        {
                            _edgeControl.ScriptToExecuteOnDocumentCreated = _scriptToExecuteOnDocumentCreated;
                            _scriptToExecuteOnDocumentCreatedCommitted = true;
                        }

                        if (e.isTopLevel)
                        {
                            // The handler's choice about hiding the client marker applies to this
                            // top-level navigation. OnWebResourceRequested and OnContentLoading
                            // read it for the document's requests.
                            _hideNwbcInUserAgent = args.HideNwbcInUseragent;

                            Busy = true;
                            _pendingToplevelNavigation = null;
                            // TryCreate leaves the field null for relative or malformed URIs. A
                            // null field disables the cross-domain frame check in
                            // OnWebResourceRequested.
                            Uri.TryCreate(e.uri, UriKind.Absolute, out _pendingToplevelNavigation);
                        }
                        else
                        {
                            // Register frame navigation
                            _pendingFrameNavigations.Add(e.uri);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Matches the native new-window request to an opening recorded by OnWindowOpening. The
        /// lookup tries an exact key first. If that fails and exactly one opening is pending, that
        /// one is taken. Otherwise the first key containing the requested URI is used. For example,
        /// a request for "about:blank" matches the pending key "about:blank?dt=6381...". The
        /// matched entry decides what is done, and it is removed in every branch.
        /// </summary>
        private void OnNewWindowRequested(object sender, AxEdgeAxControl.IEdgeControlEvents_OnNewWindowRequestedEvent e)
        {
            using (new Footprint<Ambits.Browser>(null, ", Uri=", e.uri))
            {
                String url = e.uri;
                if (!_openingWindows.ContainsKey(url))
                {
                    if (_openingWindows.Count == 1)
                    {
                        url = _openingWindows.First().Key;
                    }
                    else
                    {
                        foreach (String key in _openingWindows.Keys)
                        {
                            if (key.Contains(url))
                            {
                                url = key;
                                break;
                            }
                        }
                    }
                }
                // A request with no matching opening gets no window. The page's own window.open is
                // called again instead, so it goes through the injected proxy and arrives back
                // here as a window_opening message.
                if (!_openingWindows.ContainsKey(url))
                {
                    e.handled = true;
                    _edgeControl.BeginInvoke(new Action(() =>
                    {
                        if (!_disposed && !_crashed)
                        {
                            _edgeControl.ProvideNewWindow(e.deferToken, null);
                            // The URI is serialised as a JSON string, so quotes or backslashes in
                            // it cannot break the generated script.
                            _edgeControl.ExecuteScript("window.open(" + new JavaScriptSerializer().Serialize(e.uri) + ");");
                        }
                    }
                    ));
                }
                else if (_openingWindows[url].Key)
                {
                    e.handled = true;
                    _edgeControl.BeginInvoke(new Action(() =>
                    {
                        if (!_disposed && !_crashed)
                        {
                            _edgeControl.ProvideNewWindow(e.deferToken, null);
                        }
                    }
                    ));
                }
                else if (_openingWindows[url].Value != null)
                {
                    // The new control's web view is handed over, so the popup's content renders
                    // inside that control and keeps its script relationship with this page.
                    object newWebView = _openingWindows[url].Value._edgeControl.WebView;
                    _edgeControl.BeginInvoke(new Action(() =>
                    {
                        if (!_disposed && !_crashed)
                        {
                            _edgeControl.ProvideNewWindow(e.deferToken, newWebView);
                        }
                    }
                    ));
                    e.handled = true;
                }
                else
                {
                    // An opening recorded without a control leaves the request unhandled, so the
                    // native control applies its default behaviour.
                    e.handled = false;
                }
                _openingWindows.Remove(url);
            }
        }

        /// <summary>
        /// Records the crash only once. InstanceCrashed is posted rather than raised inside the
        /// native callback, and its subscribers are checked both before and after posting.
        /// </summary>
        private void OnProcessFailed(object sender, AxEdgeAxControl.IEdgeControlEvents_OnProcessFailedEvent e)
        {
            using (new Footprint<Ambits.Browser>())
            {
                if (!_crashed)
                {
                    _crashed = true;
                    if (InstanceCrashed != null)
                    {
                        _edgeControl.BeginInvoke(new Action(() =>
                        {
                            InstanceCrashed?.Invoke(this, new EventArgs());
                        }
                        ));
                    }
                }
            }
        }

        /// <summary>
        /// Completes the head query with the native result (success is the inverse of the error
        /// flag), removes it, and starts the next one. Because removal happens after the callback,
        /// a query submitted from inside a callback is queued behind the head and is started here.
        /// </summary>
        private void OnQueryFinished(object sender, AxEdgeAxControl.IEdgeControlEvents_OnQueryFinishedEvent e)
        {
            using (new Footprint<Ambits.Browser>())
            {
            if (_queuedQueries.Count > 0)
            {
                _queuedQueries[0].Finished(!e.error, e.result);
                _queuedQueries.RemoveAt(0);
                if (_queuedQueries.Count > 0)
                {
                    _queuedQueries[0].Perform();
                }
            }
            }
        }

        /// <summary>
        /// Turns the native bitmap handle into an Image and releases the waiting CaptureScreen
        /// task. The field is cleared before the task starts, so a continuation that calls
        /// CaptureScreen again begins a new capture instead of getting the finished task.
        /// </summary>
        private void OnScreenCaptured(object sender, AxEdgeAxControl.IEdgeControlEvents_OnScreenCapturedEvent e)
        {
            using (new Footprint<Ambits.Browser>())
            {
                IntPtr hdib = new IntPtr((int)e.imageData);
                _currentScreenCapture = Image.FromHbitmap(hdib);
                Task<Image> currentScreenCaptureTask = _currentScreenCaptureTask;
                _currentScreenCaptureTask = null;
                currentScreenCaptureTask.Start();
            }
        }

        /// <summary>
        /// Completes the head script with its converted result. Only JSON string results survive
        /// the conversion, as ConvertJsResultToObject shows. The next queued source is then
        /// executed.
        /// </summary>
        private void OnScriptFinished(object sender, AxEdgeAxControl.IEdgeControlEvents_OnScriptFinishedEvent e)
        {
            using (new Footprint<Ambits.Browser>())
            {
                if (_queuedScripts.Count > 0)
                {
                    _queuedScripts[0].Finished(!e.scriptError, ConvertJsResultToObject(e.result));
                    _queuedScripts.RemoveAt(0);
                    if (_queuedScripts.Count > 0)
                    {
                        SafeExecuteScript(_queuedScripts[0].Source);
                    }
                }
            }
        }

        /// <summary>
        /// Reports a refresh started by the user inside the web view. It also re-announces
        /// SecurityLevel so that bound views re-read it.
        /// </summary>
        private void OnUserRefresh(object sender, EventArgs e)
        {
            UserRefresh?.Invoke(this, new RefreshEventArgs(false));
            OnPropertyChanged(this, new PropertyChangedEventArgs(nameof(SecurityLevel)));
        }

        /// <summary>
        /// Dispatches commands posted by the injected script. Commands forwarded from other frames
        /// arrive as JSON.stringify text, so messageAsJson is then a quoted JSON string, which the
        /// JsonObject constructor unwraps. Any missing attribute, failed cast or parse failure is
        /// logged with the raw message instead of propagating.
        /// </summary>
        private void OnWebMessageReceived(object sender, AxEdgeAxControl.IEdgeControlEvents_OnWebMessageReceivedEvent e)
        {
            using (new Footprint<Ambits.Browser>(null, ", Uri=", e.uri, ", MessageAsJson=", e.messageAsJson))
            {
            try
            {
                JsonObject obj = new JsonObject(e.messageAsJson);
                object command = obj.GetAttribute("command").FirstValue;
                switch (command as String)
                {
                    case "window_opening":
                        {
                            string url = (string)obj.GetAttribute("url")?.FirstValue;
                            string windowName = (string)obj.GetAttribute("windowName")?.FirstValue;
                            string features = (string)obj.GetAttribute("features")?.FirstValue;
                            string referer = (string)obj.GetAttribute("referer")?.FirstValue;
                            bool unloading = (bool)obj.GetAttribute("unloading")?.FirstValue;
                            string openerName = (string)obj.GetAttribute("openerName")?.FirstValue;
                            OnWindowOpening(url, windowName, features, referer, unloading, openerName);
                            break;
                        }
                    case "register_window":
                        {
                            string name = (string)obj.GetAttribute("name")?.FirstValue;
                            string location = (string)obj.GetAttribute("location")?.FirstValue;
                            // A top document registering itself gives the control its window name,
                            // which can rebuild the injected script. It starts a new frame list,
                            // because old frames belong to the previous document.
                            WindowName = name;
                            _frameNames.Clear();
                            NotifyLocationChangeToReferencedWindows(name, location);
                        }
                        break;
                    case "register_frame":
                        {
                            string frameName = (string)obj.GetAttribute("name")?.FirstValue;
                            if (frameName.IsSet())
                            {
                                _frameNames.Add(frameName);
                            }
                            string location = (string)obj.GetAttribute("location")?.FirstValue;
                            NotifyLocationChangeToReferencedWindows(frameName, location);
                        }
                        break;
                    case "post_windowproxy_message":
                        {
                            // The raw text of the message attribute is used instead of a parsed
                            // value, so object messages pass through intact. PostMessage
                            // normalises them later with JsonValue.
                            string json = (string)obj.GetAttribute("message")?.Value;
                            string targetWindowName = (string)obj.GetAttribute("targetWindowName")?.FirstValue;
                            string sourceWindowName = (string)obj.GetAttribute("sourceWindowName")?.FirstValue;
                            string origin = (string)obj.GetAttribute("origin")?.FirstValue;
                            string targetOrigin = (string)obj.GetAttribute("targetOrigin")?.FirstValue;
                            // A missing target origin becomes "*". The page-side dispatchMessage
                            // accepts "*" for any receiving origin.
                            if (targetOrigin== null)
                            {
                                targetOrigin = "*";
                            }
                            PostMessageToReferencedWindow(json, targetWindowName, sourceWindowName, origin, targetOrigin);
                        }
                        break;
                    case "execute_windowproxy_method":
                        {
                            string method = (string)obj.GetAttribute("method")?.FirstValue;
                            string targetWindowName = (string)obj.GetAttribute("targetWindowName")?.FirstValue;
                            ExecuteMethodOnReferencedWindow(method, targetWindowName);
                        }
                        break;
                    case "set_windowproxy_location":
                        {
                            string url = (string)obj.GetAttribute("url")?.FirstValue;
                            string targetWindowName = (string)obj.GetAttribute("targetWindowName")?.FirstValue;
                            bool noHistory = (bool)obj.GetAttribute("noHistory")?.FirstValue;
                            SetLocationOnReferencedWindow(url, noHistory, targetWindowName);
                        }
                        break;
                    default:
                        Log.Verbose("Received unknown command '" + command + "'.");
                        break;
                }
            }
            catch (Exception)
            {
                Log.Verbose("Received unexpected WebMessage '" + e.messageAsJson + "'.");
            }
            }
        }

        /// <summary>
        /// Forwards to a window that this instance knows by name. Messages for unknown names are
        /// dropped without a log entry, and so are the requests in the two methods below.
        /// </summary>
        private void PostMessageToReferencedWindow(string message, string targetWindowName, string sourceWindowName, string origin, string targetOrigin)
        {
            if (ReferencedWindows.ContainsKey(targetWindowName))
            {
                ReferencedWindows[targetWindowName].PostMessage(message, targetOrigin, origin, sourceWindowName, targetWindowName);
            }
        }
        private void ExecuteMethodOnReferencedWindow(string method, string targetWindowName)
        {
            if (ReferencedWindows.ContainsKey(targetWindowName))
            {
                ReferencedWindows[targetWindowName].ExecuteWindowMethod(method, targetWindowName);
            }
        }

        private void SetLocationOnReferencedWindow(string url, bool noHistory, string targetWindowName)
        {
            if (ReferencedWindows.ContainsKey(targetWindowName))
            {
                ReferencedWindows[targetWindowName].SetLocationUrl(url, noHistory, targetWindowName);
            }
        }

        /// <summary>
        /// Broadcasts a window's or frame's new location to every referenced window, so their
        /// proxies for that name report the current URL. Nothing is sent when either value is null
        /// or unset.
        /// </summary>
        private void NotifyLocationChangeToReferencedWindows(string windowName, string location)
        {
            if (windowName.IsSet() && location.IsSet())
            {
                foreach (IWindowStub referencedWindow in ReferencedWindows.Values)
                {
                    referencedWindow.OnLocationChanged(location, windowName);
                }
            }
        }

        /// <summary>
        /// Changing the name rebuilds the document-creation script with a prefix that assigns
        /// window.name in the top document. For example, "Child1" prepends if(self == top)
        /// {window.name = "Child1";}. The new script applies from the next navigation start.
        /// </summary>
        public string WindowName
        {
            get
            {
                return _windowName;
            }
            set
            {
                if (value != _windowName)
                {
                    _windowName = value;
                    _windowNameScript = value.IsSet() ? @" if(self == top) {window.name = " + JsonString(_windowName) + @";}
" : "";
                    ScriptToExecuteOnDocumentCreated = _windowNameScript + DefaultScriptToExecuteOnDocumentCreated + _openerProxyScript;
                }
            }
        }

        /// <summary>
        /// Changing the opener name appends a fragment that creates a WindowProxy for the opener in
        /// the top document and registers it in nwbc_pending_windowProxies. Location and closed
        /// updates for that name can then reach it. An unset name removes the fragment.
        /// </summary>
        public string OpenerName
        {
            get
            {
                return _openerName;
            }
            set
            {
                if (value != _openerName)
                {
                    _openerName = value;
                    _openerProxyScript = value.IsSet() ? " if(self == top) {opener = new WindowProxy(" + JsonString(_openerName) + ", null, new URL(\"about:blank\")); nwbc_pending_windowProxies[" + JsonString(_openerName) + "] = opener;}" + @"
" : "";
                    ScriptToExecuteOnDocumentCreated = _windowNameScript + DefaultScriptToExecuteOnDocumentCreated + _openerProxyScript;
                }
            }
        }

        /// <summary>
        /// Answers from frame names registered since the last register_window message.
        /// OnWindowOpening uses it across all instances to find an existing target for a named
        /// window.open.
        /// </summary>
        public bool ContainsFrame(string frameName)
        {
            return _frameNames.Contains(frameName);
        }

        private HashSet<string> _frameNames = new HashSet<string>();

        /// <summary>
        /// Windows this instance exchanges proxy commands with, keyed by window name. Children
        /// opened in other browsers are added by OnWindowOpening, and Dispose notifies and clears
        /// them.
        /// </summary>
        private Dictionary<string, IWindowStub> _referencedWindows = new Dictionary<string, IWindowStub>();

        /// <summary>
        /// Handles a window.open from page script. The URL is resolved against the referer. A named
        /// window that already exists receives the URL directly. Otherwise NewWindowRequested
        /// decides what hosts the window. When another Edge control hosts it, that control first
        /// gets a unique placeholder URL, and the page opens the placeholder so the native request
        /// can be matched in OnNewWindowRequested.
        /// </summary>
        private void OnWindowOpening(string url, string windowName, string windowFeatures, string referer, bool unloading, string openerName)
        {
            using (new Footprint<Ambits.Browser>(null, ", Url=", url, ", windowName=", windowName, ", windowFeatures=" + windowFeatures, ", referer=", referer, ", unloading=", unloading))
            {
            if (!Uri.TryCreate(url, UriKind.RelativeOrAbsolute, out Uri newUrl))
            {
                Log<Ambits.Browser>.Error("Invalid Url param in call of window.open(): " + url);
                return;
            }
            if (!newUrl.IsAbsoluteUri && Uri.TryCreate(referer, UriKind.Absolute, out Uri refererUrl))
            {
                newUrl = new Uri(refererUrl, newUrl);
            }
            if (!newUrl.IsAbsoluteUri)
            {
                Log<Ambits.Browser>.Error("Could not convert relative Url param in call of window.open(): " + url + ", base url: " + referer);
                return;
            }
            url = newUrl.AbsoluteUri;
            bool windowAlreadyOpen = false;
            // "_blank" skips every name check, so each such call opens a new window.
            if (windowName != "_blank")
            {
                // A second open of the same name, made before the first window's web view exists,
                // only updates the URL. The WebViewCreated handler below later copies that URL
                // into the new control's start URL.
                if (_openingWindowNames.ContainsKey(windowName))
                {
                    _openingWindowNames[windowName] = url;
                    return;
                }
                // If any instance already has a top window or frame with this name, the page is
                // told to open the URL into that target with its original window.open, and no new
                // control is requested.
                foreach (EdgeBrowserCtrl ctrl in OpenEdgeInstances)
                {
                        if (ctrl.WindowName == windowName || ctrl.ContainsFrame(windowName))
                        {
                            windowAlreadyOpen = true;
                            break;
                        }
                }
            }

            // Tick counts make each placeholder distinct, so OnNewWindowRequested can tell
            // concurrent openings apart. An existing target gets the real URL instead.
            string initUrl = windowAlreadyOpen ? url : "about:blank?dt=" + DateTime.Now.Ticks;
            // Each value goes through JsonString, so names or URLs containing quotes stay valid
            // JSON. Features are only included when the page supplied them.
            string message = "{\"command\":\"open_window\",\"url\":" + JsonString(initUrl) + ",\"windowName\":" + JsonString(windowName) + (windowFeatures != null ? ",\"features\":" + JsonString(windowFeatures) : "") + "}";

            if (windowAlreadyOpen)
            {
                Log<Ambits.Browser>.Verbose("A window or frame with name '" + windowName + "' is already open. Skip opening new Edge window.");
                _edgeControl.PostWebMessageAsJson(message);
                return;
            }

            int width = 0;
            int height = 0;
            bool hasWindowFeatures = false;
            // Only width and height are read from the comma-separated feature string, and an
            // optional case-insensitive "px" suffix is allowed. For example, "width=800px,
            // height=600,resizable" yields width 800 and height 600. Any value that parses sets
            // hasWindowFeatures.
            if (windowFeatures.IsSet())
            {
                string[] parts = windowFeatures.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                foreach (string part in parts)
                {
                    string[] subparts = part.Split(new char[] { '=' }, StringSplitOptions.RemoveEmptyEntries);
                    if (subparts.Length == 2)
                    {
                        if (subparts[0].Trim().Equals("width"))
                        {
                            string widthValue = subparts[1].Trim();
                            if (widthValue.EndsWith("px", StringComparison.InvariantCultureIgnoreCase))
                            {
                                widthValue = widthValue.Substring(0, widthValue.Length - 2);
                            }
                            if (int.TryParse(widthValue, out width))
                            {
                                hasWindowFeatures = true;
                            }
                        }
                        else if (subparts[0].Trim().Equals("height"))
                        {
                            string heightValue = subparts[1].Trim();
                            if (heightValue.EndsWith("px", StringComparison.InvariantCultureIgnoreCase))
                            {
                                heightValue = heightValue.Substring(0, heightValue.Length - 2);
                            }
                            if (int.TryParse(heightValue, out height))
                            {
                                hasWindowFeatures = true;
                            }
                        }
                    }
                }
            }
            if (NewWindowRequested != null)
            {
                NewWindowRequestedEventArgs e = new NewWindowRequestedEventArgs(url, hasWindowFeatures, null, hasWindowFeatures, height, width, true, false);
                NewWindowRequested(this, e);

                EdgeBrowserCtrl newEdgeControl = e.NewWebBrowserCtrl as EdgeBrowserCtrl;
                if (e.Cancel)
                {
                    // Recording the cancellation under the placeholder makes OnNewWindowRequested
                    // provide no window if the native request still arrives.
                    _openingWindows[initUrl] = new KeyValuePair<bool, EdgeBrowserCtrl>(true, null);
                    return;
                }
                if (newEdgeControl != null)
                {
                    newEdgeControl.WindowName = windowName;
                    newEdgeControl._startUrl = url;
                    // When the opener page is unloading, it can no longer run the open_window
                    // round trip, so the new control simply loads the URL itself.
                    if (unloading)
                    {
                        newEdgeControl.Navigate(url);
                    }
                    else
                    {
                        _openingWindowNames.Add(windowName, null);
                        newEdgeControl.WebViewCreated += async (object edgeControl, EventArgs ev) =>
                        {
                            // If this opener crashed or was disposed before the new web view
                            // appeared, the new control loads the URL by itself and no opening is
                            // registered here.
                            if (_crashed || _disposed)
                            {
                                if (!newEdgeControl._disposed && !newEdgeControl._crashed)
                                {
                                    newEdgeControl.Navigate(url);
                                }
                                return;
                            }
                            // The opening is registered first, and then open_window is posted. The
                            // page's openInternal call then raises a native new-window request
                            // that OnNewWindowRequested answers with this control's web view.
                            _openingWindows[initUrl] = new KeyValuePair<bool, EdgeBrowserCtrl>(false, newEdgeControl);
                            if (_openingWindowNames[windowName].IsSet())
                            {
                                newEdgeControl._startUrl = _openingWindowNames[windowName];
                            }
                            _openingWindowNames.Remove(windowName);
                            _edgeControl.PostWebMessageAsJson(message);
                            // After three seconds the entry is checked again. If it is still
                            // present and still refers to the new control, the native request
                            // never consumed it. The new control then loads the placeholder by
                            // itself, and OnNavigationComplete can move it on to its start URL.
                            await Task.Delay(3000);
                            if (_openingWindows.ContainsKey(initUrl))
                            {
                                if (_openingWindows[initUrl].Value == newEdgeControl)
                                {
                                    _openingWindows.Remove(initUrl);
                                    if (!newEdgeControl._disposed && !newEdgeControl._crashed)
                                    {
                                        newEdgeControl.Navigate(initUrl);
                                    }
                                }
                            }
                        };
                    }
                }
                else if (e.IsCrossBrowser && e.NewWebBrowserCtrl is IWindowStub)
                {
                    // A window hosted by another browser is linked in both directions by name.
                    // Proxy messages, method calls and location changes can then cross between the
                    // two, and the stub is navigated to the URL from the event arguments.
                    IWindowStub stub = e.NewWebBrowserCtrl as IWindowStub;
                    stub.WindowName = windowName;
                    stub.OpenerName = openerName;
                    stub.ReferencedWindows[openerName] = this;
                    ReferencedWindows[windowName] = stub;
                    ((IWebBrowserCtrl)stub).Navigate(e.Url);
                    // The placeholder key with no control makes OnNewWindowRequested leave a
                    // native request for it unhandled. The same applies in the two branches below.
                    _openingWindows[initUrl] = new KeyValuePair<bool, EdgeBrowserCtrl>(false, null);
                }
                else
                {
                    _openingWindows[initUrl] = new KeyValuePair<bool, EdgeBrowserCtrl>(false, null);
                }
            }
            else
            {
                _openingWindows[initUrl] = new KeyValuePair<bool, EdgeBrowserCtrl>(false, null);
            }
        }
        }

        public Dictionary<string, IWindowStub> ReferencedWindows
        {
            get
            {
                return _referencedWindows;
            }
        }

        // Called with the respective WebView
        private void OnWebViewCreated(object sender, EventArgs e)
        {
            using (new Footprint<Ambits.Browser>())
            {
            if (__dispatcher == null)
            {
                __dispatcher = Dispatcher.FromThread(Thread.CurrentThread);
            }
            _edgeControl.IsStatusBarEnabled = false;
            _edgeControl.OpticalZoom = OpticalZoom;
            OpenEdgeInstances.Add(this);
            WebViewCreated?.Invoke(this, e);
            }
        }

        /// <summary>
        /// Decides whether a request is answered without reaching the network. A document with a
        /// recorded abort message gets that message as an HTTP 200 page, and the entry is removed
        /// so a later attempt is checked again. With the security check enabled, a
        /// ResourceDownloadStarting handler can cancel any other resource, which then receives an
        /// empty 403.
        /// </summary>
        private bool IsBlockedByWhiteList(AxEdgeAxControl.IEdgeControlEvents_OnWebResourceRequestedEvent e)
        {
            string requestUri = e.requestUri;
            WebResourceContext resourceContext = (WebResourceContext)e.resourceContext;

            bool blocked = false;
            if (resourceContext == WebResourceContext.Document)
            {
                // Toplevel navigation is in _blockedNavigations, if the via OnNavigationStarting was not cancelled.
                if (_blockedNavigations.ContainsKey(requestUri))
                {
                    e.provideCustomResponse = true;
                    ProvideWebResponse(e.deferToken, 200, "OK", "", _blockedNavigations[requestUri] /*HTTP 200 status containing AbortMessage*/);
                    _blockedNavigations.Remove(requestUri);
                    blocked = true;
                }
            }
            else if (__isHttpSecurityCheckEnabled && ResourceDownloadStarting != null)
            {
                ResourceDownloadEventArgs rdea = new ResourceDownloadEventArgs(requestUri, e.requestHeaders);
                ResourceDownloadStarting(this, rdea);
                if (rdea.Cancel)
                {
                    e.provideCustomResponse = true;
                    ProvideWebResponse(e.deferToken, 403, "Forbidden", "", ""); // Cross-domain navigation blocked by white list
                    blocked = true;
                }
            }
            if (blocked)
            {
                Log<Ambits.Browser>.Verbose("Edge webrequest to url '" + requestUri + "' blocked by whitelist.");
            }
            return blocked;
        }
        
        // OnWebResourceRequested is always called before OnContentLoading
        private async void OnWebResourceRequested(object sender, AxEdgeAxControl.IEdgeControlEvents_OnWebResourceRequestedEvent e)
        {
            string URI = e.requestUri;
            string method = e.requestMethod;
            string headers = e.requestHeaders;
            string postBody = e.requestPostbody;

            using (new Footprint<Ambits.Browser>(null, ", RequestUri=", URI, ", RequestMethod=", method))
            {
            if (IsBlockedByWhiteList(e))
            {
                return;
            }

            WebResourceContext resourceContext = (WebResourceContext)e.resourceContext;
            if (resourceContext != WebResourceContext.Document)
            {
                // No further handling required since webresource is not document, eg. image, xml, file
                return;
            }

            // Edit request headers for document

            if (__originalUserAgent == null && headers != null)
            {
                // Request headers arrive as newline-separated "name: value" lines, and the header
                // name is matched case-insensitively.
                foreach (string line in headers.Split('\n'))
                {
                    if (line.StartsWith("user-agent:", StringComparison.InvariantCultureIgnoreCase))
                    {
                        string userAgent = line.Substring("user-agent:".Length).Trim();
                        if (userAgent.Length > 0)
                        {
                            __originalUserAgent = userAgent;
                            if (!userAgent.Contains("SAP NetWeaverBusinessClient"))
                            {
                                // Insert "SAP NetWeaverBusinessClient"
                                int insertIndex = userAgent.IndexOf(")", StringComparison.Ordinal);
                                if (insertIndex > 0)
                                {
                                    userAgent = userAgent.Insert(insertIndex, "; SAP NetWeaverBusinessClient");
                                }
                            }
                            __patchedUserAgent = userAgent;
                            // Without a closing parenthesis after the first character, the patched
                            // agent equals the original, and the unchanged agent is logged as a
                            // warning.
                            if (!__patchedUserAgent.Contains("SAP NetWeaverBusinessClient"))
                            {
                                Log<Ambits.Browser>.Warn("Could not patch originl useragent '" + __originalUserAgent + "', no suitable place for 'SAP NetWeaverBusinessClient' found");
                            }
                        }
                    }
                }
            }

            if (__originalUserAgent != null)
            {
                // Patch ... SAP NetWeaverBusinessClient: ... User-Agent request header (Edge renders differently with "Business Client" in User-Agent request header)
                if (!_hideNwbcInUserAgent)
                {
                    if (headers != null)
                    {
                        // Interceptor has not yet patched this request, regardless if next call is again from this interceptor or before the interceptor is called the first time.
                        if (headers.Contains(__originalUserAgent))
                        {
                            headers = headers.Replace(__originalUserAgent, __patchedUserAgent);
                        }
                        else if (!headers.Contains(__patchedUserAgent))
                        {
                            headers = headers + "\n" + __patchedUserAgent;
                        }
                    }
                    else
                    {
                        headers = __patchedUserAgent;
                    }
                }
                else if (headers != null && headers.Contains(__patchedUserAgent))
                {
                    headers = headers.Replace(__patchedUserAgent, __originalUserAgent);
                }
                // The request is only flagged as modified when the header text actually changed.
                if (e.requestHeaders != headers)
                {
                    e.requestHeaders = headers;
                    e.modifyRequest = true;
                }
            }
            bool crossDomain = false;
            Uri frameUri = null;

            // Handle POST
            if (_pendingFrameNavigations.Contains(URI))
            {
                if (_pendingToplevelNavigation != null)
                {
                    if (Uri.TryCreate(URI, UriKind.Absolute, out frameUri))
                    {
                        // The frame is cross-domain when its scheme, host or port differs from the
                        // top-level page. For example, a top page on https host A port 443 and a
                        // frame on https host B make crossDomain true.
                        if (frameUri.Scheme != _pendingToplevelNavigation.Scheme || frameUri.Host != _pendingToplevelNavigation.Host || frameUri.Port != _pendingToplevelNavigation.Port)
                        {
                            crossDomain = true;
                        }
                    }
                }
                _pendingFrameNavigations.Remove(URI);
            }
            else if (_pendingTopLevelNavData != null && _pendingTopLevelNavData.Url == URI)
            {
                // Non-empty POST data turns the request into a POST whose body is the data decoded
                // as UTF-8 text.
                if (_pendingTopLevelNavData.PostData?.Length > 0)
                {
                    e.requestMethod = "POST";
                    e.requestPostbody = Encoding.UTF8.GetString(_pendingTopLevelNavData.PostData);
                    e.modifyRequest = true;
                }
                // Each extra header is appended as a "Key: Value" line, with a newline separator
                // when headers already exist.
                if (_pendingTopLevelNavData.Headers.Count > 0)
                {
                    foreach (KeyValuePair<String, String> pair in _pendingTopLevelNavData.Headers)
                    {
                        if (e.requestHeaders.Length > 0)
                        {
                            e.requestHeaders += "\n";
                        }
                        e.requestHeaders += pair.Key + ": " + pair.Value;
                    }
                    e.modifyRequest = true;
                }
                // The stored data applies to a single request only, so a reload or later request
                // for the same URL goes out unchanged.
                _pendingTopLevelNavData = null;
            }

            if (crossDomain)
            {
                // Cross domain frame handling
                e.provideCustomResponse = true;
                // The defer token is copied before the await, so the response can still be matched
                // to this request when it is provided later.
                object deferToken = e.deferToken;

                WinInetHttpRequest req = new WinInetHttpRequest(new Uri(URI), method);
                // WinInet is told not to attach its own cookies. The cookie header copied from the
                // web view's request lines below is sent instead.
                req.Flags.Add(Native.InetRequestFlags.INTERNET_FLAG_NO_COOKIES);

                string[] headerLines = headers.Split('\n');
                foreach (string line in headerLines)
                {
                    // Each line is split at its first colon. Lines without a colon, or starting
                    // with one, are skipped.
                    int sep = line.IndexOf(':');
                    if (sep > 0)
                    {
                        string name = line.Substring(0, sep);
                        string value = line.Substring(sep + 1).Trim();

                        req.Headers.Add(name, value);
                    }
                }

                if (method == "POST" && postBody != null)
                {
                    req.PostBody = Encoding.UTF8.GetBytes(postBody);
                }
                WinInetHttpResponse resp = await req.SendAsync(0, false, false, false, false, null, true);

                int status = (int)resp.StatusCode;
                // The reason phrase is taken from the raw status line. For example, "HTTP/1.1 200
                // OK" with status 200 gives "OK". If nothing follows the code, the name of the
                // status enum member is used, such as "NotFound".
                string statusFromHeaderString = resp.Headers["Status"];
                string statusString = status + "";
                int n = statusFromHeaderString.IndexOf(statusString);
                string statusT = n > 0 ? statusFromHeaderString.Substring(n + statusString.Length).Trim() : "";
                if (statusT.Length == 0)
                {
                    statusT = resp.StatusCode.ToString();
                }
                string headerString = "";
                bool isGZip = false;
                bool isUtf16 = false;
                bool isCheckedForScriptInjection = false;

                // Headers
                bool firstHeader = true;
                List<Cookie> cookies = new List<Cookie>();
                // The response headers are re-serialised into newline-separated lines, with
                // multi-valued headers split into one line per value. The raw Status entry is
                // skipped. Set-Cookie values are parsed and still forwarded.
                foreach (KeyValuePair<string, string> header in resp.Headers)
                {
                    if (header.Key == "Status")
                    {
                        continue;
                    }

                    foreach (string value in header.Value.Split('\n'))
                    {
                        // A gzip content-encoding header is left out of the forwarded headers,
                        // because the body is decompressed below before it is handed to the web
                        // view.
                        if (header.Key.ToLowerInvariant() == "content-encoding" && value.ToLowerInvariant() == "gzip")
                        {
                            isGZip = true;
                        }
                        else
                        {
                            if (header.Key.ToLowerInvariant() == "content-type")
                            {
                                if (value.ToLowerInvariant().Contains("charset=utf-16"))
                                {
                                    isUtf16 = true;
                                }
                                // Only responses whose content type contains text/html are read
                                // and modified. Other cross-domain responses are handed back
                                // without content.
                                if (value.ToLowerInvariant().Contains("text/html"))
                                {
                                    isCheckedForScriptInjection = true;
                                }
                            }
                            else if (header.Key.ToLowerInvariant() == "set-cookie")
                            {
                                Cookie cookie = CookieHandler.ParseCookie(frameUri, value);
                                if (cookie != null)
                                {
                                    cookies.Add(cookie);
                                }
                            }
                            else if (header.Key.ToLowerInvariant() == "content-length")
                            {
                                // Drop content length header because length might be changed by script injection
                                continue;
                            }
                            if (firstHeader)
                            {
                                firstHeader = false;
                            }
                            else
                            {
                                headerString += "\n";
                            }
                            headerString += header.Key + ": " + value;
                        }
                    }
                }

                // The script is inserted before the earliest of "<body", "</head>" and "<script".
                // For example, if these occur at 250, 200 and 50, the script goes in at 50, before
                // the page's first script. If none occurs, it goes at the start of the content.
                if (isCheckedForScriptInjection)
                {
                    StreamReader stream = isGZip ? new StreamReader(new GZipStream(resp.ContentStream, CompressionMode.Decompress)) : new StreamReader(resp.ContentStream);
                    string content = stream.ReadToEnd();

                    int index = FindBefore(ref content, "<body", 0);
                    index = FindBefore(ref content, "</head>", index);
                    index = FindBefore(ref content, "<script", index);
                    content = content.Insert(index, "<script>\n" + ScriptToExecuteOnDocumentCreated + "</script>");
                    
                    // A UTF-16 response is sent back as little-endian UTF-16 bytes, so its
                    // declared charset still matches. Any other response is sent back as a string.
                    object contentObject = isUtf16 ? (object)Encoding.Unicode.GetBytes(content) : content;
                    ProvideWebResponse(deferToken, status, statusT, headerString, contentObject);
                }
                else
                {
                    ProvideWebResponse(deferToken, -1, null, null, null);
                }
            }
            }
        }

        /// <summary>
        /// Responses are provided on the control's thread through BeginInvoke. Disposal and crash
        /// are checked both before posting and when the posted action runs, because either can
        /// happen in between.
        /// </summary>
        private void ProvideWebResponse(object deferToken, int responseStatusCode, string responseReasonPhrase, string responseHeaders, object responseContent)
        {
            if (!_disposed && !_crashed)
            {
                _edgeControl.BeginInvoke(new Action(() =>
                {
                    if (!_disposed && !_crashed)
                    {
                        _edgeControl.ProvideWebResponse(deferToken, responseStatusCode, responseReasonPhrase, responseHeaders, responseContent);
                    }
                }));
            }
        }

        /// <summary>
        /// A close requested by page script marks the coming close as script-driven, so
        /// TryLeavePage confirms it without a beforeunload round trip. Closing is then raised with
        /// fresh arguments.
        /// </summary>
        private void OnWindowCloseRequested(object sender, EventArgs e)
        {
            using (new Footprint<Ambits.Browser>())
            {
                _closingByScript = true;
                Closing?.Invoke(this, new CancellableEventArgs());
            }
        }

        /// <summary>A zoom set on the control goes to the web view once it exists (the web view reports its own changes back).</summary>
        protected override void OnPropertyChanged(object sender, PropertyChangedEventArgs args)
        {
            // Membership in OpenEdgeInstances means the web view exists. The inequality check
            // avoids writing back a zoom value that OnZoomFactorChanged has just read from the
            // control.
            if (args.PropertyName == nameof(OpticalZoom) && OpenEdgeInstances.Contains(this) && _edgeControl.OpticalZoom != OpticalZoom)
            {
                _edgeControl.OpticalZoom = OpticalZoom;
            }

            base.OnPropertyChanged(sender, args);
        }

        /// <summary>
        /// Mirrors zoom changes made inside the web view into OpticalZoom. If this raises
        /// OnPropertyChanged, the equality check there keeps the value from being pushed back.
        /// </summary>
        private void OnZoomFactorChanged(object sender, AxEdgeAxControl.IEdgeControlEvents_OnZoomFactorChangedEvent e)
        {
            using (new Footprint<Ambits.Browser>())
            {
            OpticalZoom = e.newZoomFactor;
            }
        }

        /*
        * Public static interface
        */
        public static void SetEnvironmentOptions(string browserExecutableFolder, bool isHttpSecurityCheckEnabled, string edgeUiLanguage)
        {
            __browserExecutableFolder = browserExecutableFolder;
            __isHttpSecurityCheckEnabled = isHttpSecurityCheckEnabled;
            __edgeUiLanguage = edgeUiLanguage;
        }

        /*
        * Public dll internal interface
        */
        public override void Back()
        {
            using (new Footprint<Ambits.Browser>())
            {
                _edgeControl.GoBack();
            }
        }

        /// <summary>
        /// Returns a task that completes with the next captured image. Calls made while a capture
        /// is pending share the same task. After disposal or a crash, the last image is returned at
        /// once. Starting a new capture disposes the previous image, so a caller that keeps it must
        /// copy it first.
        /// </summary>
        public Task<Image> CaptureScreen()
        {
            using (new Footprint<Ambits.Browser>())
            {
                if (_disposed || _crashed)
                {
                    return Task.Run(() =>
                    {
                        return _currentScreenCapture;
                    });
                }
                if (_currentScreenCaptureTask == null)
                {
                    _currentScreenCapture?.Dispose();
                    _currentScreenCapture = null;
                    _currentScreenCaptureTask = new Task<Image>(() =>
                    {
                        return _currentScreenCapture;
                    });
                    _edgeControl.CaptureScreen();
                }
                return _currentScreenCaptureTask;
            }
        }

        /// <summary>
        /// Tears down in this order: events are removed, the native control is disposed, and then
        /// every referenced window is told that this window closed and the references are cleared.
        /// Disposing the native control still raises OnAxControlDisposed, because the Disposed
        /// handler is never removed, so its shared cleanup also runs.
        /// </summary>
        public override void Dispose()
        {
            if (!_disposed)
            {
                using (new Footprint<Ambits.Browser>())
                {
                    Canvas = null;

                    UnregisterEvents();
                    _edgeControl.Dispose();
                    foreach(IWindowStub window in ReferencedWindows.Values)
                    {
                        try
                        {
                            window.OnWindowClosed(WindowName);
                        }
                        catch (Exception) { }
                    }
                    ReferencedWindows.Clear();
                    _disposed = true;
                }
            }
        }

        public void DisposeRemoteInstance()
        {
        }

        /// <summary>
        /// Delivers a proxy message to this page. The injected top-document listener routes
        /// dispatch_windowproxy_message either to the registered frame named as the target or to
        /// the page's message listeners.
        /// </summary>
        public void PostMessage(string message, string targetOrigin, string origin, string sourceWindowId, string targetWindowId)
        {
            if (_disposed)
            {
                return;
            }
            string jsonMessage = "{\"command\":\"dispatch_windowproxy_message\",\"message\":" + JsonValue(message) + ",\"targetOrigin\":" + JsonString(targetOrigin) + ",\"origin\":" + JsonString(origin) + ",\"sourceWindowName\":" + JsonString(sourceWindowId) + ",\"targetWindowName\":" + JsonString(targetWindowId) + "}";
            _edgeControl.PostWebMessageAsJson(jsonMessage);
        }

        /// <summary>
        /// Produces a JSON string literal, and null becomes "". For example, a"b becomes "a\"b".
        /// </summary>
        private static string JsonString(string value)
        {
            return new JavaScriptSerializer().Serialize(value ?? "");
        }

        /// <summary>
        /// Makes any message text valid JSON. Parseable JSON is re-serialised in compact form, so {
        /// "a" : 1 } becomes {"a":1}. Text that does not parse is wrapped as a JSON string literal.
        /// </summary>
        private static string JsonValue(string json)
        {
            JavaScriptSerializer serializer = new JavaScriptSerializer();
            try
            {
                return serializer.Serialize(serializer.DeserializeObject(json));
            }
            catch (ArgumentException)
            {
                return serializer.Serialize(json);
            }
            catch (InvalidOperationException)
            {
                return serializer.Serialize(json);
            }
        }

        /// <summary>
        /// Only blur, focus, close and reload are forwarded, and the name is matched
        /// case-insensitively. In the page, reload calls location.reload and the other names are
        /// called as window methods. Any other name is logged as a warning.
        /// </summary>
        public void ExecuteWindowMethod(string method, string windowName)
        {
            if (_disposed)
            {
                return;
            }

            string[] supportedMethods = new string[] { "blur", "focus", "close", "reload" };
            foreach (string supportedMethod in supportedMethods)
            {
                if (supportedMethod.Equals(method, StringComparison.InvariantCultureIgnoreCase))
                {
                    string jsonMessage = "{\"command\":\"execute_window_method\",\"method\":" + JsonString(method) + ",\"targetWindowName\":" + JsonString(windowName) + "}";
                    _edgeControl.PostWebMessageAsJson(jsonMessage);
                    return;
                }
            }
            Log<Ambits.Browser>.Warn("Attempt to execute unsupported method " + method + "() of window '" + windowName + "'!");
        }

        /// <summary>
        /// Asks this page to navigate the named window. With noHistory, the injected handler uses
        /// location.replace, so the current entry is not kept in history.
        /// </summary>
        public void SetLocationUrl(string url, bool noHistory, string windowName)
        {
            if (_disposed)
            {
                return;
            }
            string jsonMessage = "{\"command\":\"set_window_location\",\"url\":" + JsonString(url) + ",\"targetWindowName\":" + JsonString(windowName) + ",\"noHistory\":" + (noHistory ? "true" : "false") + "}";
            _edgeControl.PostWebMessageAsJson(jsonMessage);
        }

        /// <summary>
        /// Updates the location held by this page's proxy for the named window. The injected
        /// top-document listener routes the update to the opener frame recorded for that name, or
        /// to the top page itself.
        /// </summary>
        public void OnLocationChanged(string newLocationUrl, string windowName)
        {
            if (_disposed)
            {
                return;
            }
            string jsonMessage = "{\"command\":\"update_windowproxy_location\",\"url\":" + JsonString(newLocationUrl) + ",\"windowName\":" + JsonString(windowName) + "}";
            _edgeControl.PostWebMessageAsJson(jsonMessage);
        }

        /// <summary>
        /// Sets the closed flag on this page's proxy for the window that just closed.
        /// </summary>
        public void OnWindowClosed(string windowName)
        {
            // Do not call Dispose() in this method, it is called nested in a remote call of pending close() from other web content, i.e. the window itself
            if (_disposed)
            {
                return;
            }

            string jsonMessage = "{\"command\":\"update_windowproxy_closed\",\"windowName\":" + JsonString(windowName) + "}";
            _edgeControl.PostWebMessageAsJson(jsonMessage);
        }

        /// <summary>
        /// Fire-and-forget variant. It reports success before the script has run, whatever the
        /// result turns out to be.
        /// </summary>
        public override IJavascriptResponse EvaluateScript(string name, object[] parameters)
        {
            using (new Footprint<Ambits.Browser>())
            {
                EvaluateScriptAsync(name, parameters);
                return new JavascriptResponse(true, null); // synchronous call returns success
            }
        }

        /// <summary>
        /// Builds a call expression from a function name and its arguments. For example, name "f"
        /// with arguments "a", 2 and true gives f("a", 2, true). With no name, or with "eval", the
        /// single parameter is used as the script source, which is how ScanDocumentForFavicon runs
        /// its scan. The returned task completes when OnScriptFinished reaches the script.
        /// </summary>
        public override System.Threading.Tasks.Task<IJavascriptResponse> EvaluateScriptAsync(string name, object[] parameters)
        {
            using (new Footprint<Ambits.Browser>())
            {
            String source = "";
            if (name != null && name.Length > 0 && name != "eval")
            {
                source += name + "(";
                bool firstparam = true;
                if (parameters != null)
                {
                    foreach (object p in parameters)
                    {
                        if (!firstparam)
                        {
                            source += ", ";
                        }
                        // String arguments go through JsonString. Other values are serialised by
                        // JavaScriptSerializer, so arrays and objects become JavaScript literals.
                        if (p is string)
                        {
                            source += JsonString(p.ToString());
                        }
                        else
                        {
                            JavaScriptSerializer serializer = new JavaScriptSerializer();
                            string s = serializer.Serialize(p);
                            source += s;
                        }
                        firstparam = false;
                    }
                }
                source += ")";
            }
            else if (parameters.Length == 1)
            {
                source += parameters[0];
            }
            if (source.Length > 0)
            {
                Script script = new Script(source);
                SubmitScript(script);
                return script.Awaiter;
            }
            return Task.Run<IJavascriptResponse>(() => { return new JavascriptResponse(false, "Invalid parameters."); });
            }
        }

        public override void ExecuteScript(string script)
        {
            using (new Footprint<Ambits.Browser>())
            {
                SubmitScript(new Script(script));
            }
        }

        public override void Find(string searchText, List<MatchOptions> matchOptions, bool forward, bool findNext)
        {

        }

        /// <summary>
        /// Reads the page's HTML with two chained DevTools queries. DOM.getDocument with depth -1
        /// yields the root node id, and DOM.getOuterHTML then returns its markup. The second query
        /// is submitted from inside the first one's callback, so it queues behind the head and
        /// OnQueryFinished starts it next. The task completes on every path, with "" when either
        /// step fails.
        /// </summary>
        public override Task<string> GetDocumentTextAsync()
        {
            using (new Footprint<Ambits.Browser>())
            {
                string documentText = "";
                Task<string> resultAwaiter = new Task<string>(() => documentText);
                new Query(
                    () => _edgeControl.QueryDevToolsProtocol("DOM.getDocument", "{ \"depth\": -1 }"),
                (bool success1, string result1) =>
                {
                    using (new Footprint<Ambits.Browser>(null, "GetDocumentTextAsync part 1: get document"))
                    {
                    if (success1)
                    {
                        JsonObject resultObj = new JsonObject(result1);
                        object nodeId = resultObj.GetAttribute("root").Values[0].GetAttribute("nodeId").FirstValue;

                        new Query(
                            () => _edgeControl.QueryDevToolsProtocol("DOM.getOuterHTML", "{ \"nodeId\": " + nodeId + " }"),
                        (bool success2, string result2) =>
                        {
                            using (new Footprint<Ambits.Browser>(null, "GetDocumentTextAsync part 2: get document text"))
                            {
                            if (success2)
                            {
                                JsonObject documentTextObj = new JsonObject(result2);
                                documentText = documentTextObj.GetAttribute("outerHTML").FirstValue as string ?? "";
                            }
                            resultAwaiter.Start();
                        }
                        }
                        ).Submit(_queuedQueries);
                    }
                    else
                    {
                        resultAwaiter.Start();
                    }
                    }
                }
                ).Submit(_queuedQueries);
                return resultAwaiter;
            }
        }

        /// <summary>
        /// These values match the COM IDispatch::Invoke flags for method calls, property gets,
        /// property puts and by-reference puts.
        /// </summary>
        internal enum DispatchFlags
        {
            Method = 1,
            GetProperty = 2,
            SetProperty = 4,
            SetRefProperty = 8
        };

        /// <summary>
        /// Calls a member of a script object through IDispatch. A "get_" or "set_" prefix selects a
        /// property get or put on the name after the prefix. For example, "get_title" reads
        /// property title. Failures are logged and returned as a failed response with the message,
        /// and a null object returns null.
        /// </summary>
        public override IJavascriptResponse InvokeJsObjectMethod(Object jsObject, String member, Object[] methodParams)
        {
            int flags;
            if (jsObject != null)
            {
                flags = (int)DispatchFlags.Method;
                if (methodParams == null)
                {
                    methodParams = new Object[0];
                }
                if (member != null)
                {
                    if (member.StartsWith("get_"))
                    {
                        flags = (int)DispatchFlags.GetProperty;
                        member = member.Substring(4);
                    }
                    else if (member.StartsWith("set_"))
                    {
                        flags = (int)DispatchFlags.SetProperty;
                        member = member.Substring(4);
                    }
                }
                try
                {
                    object result;
                    _edgeControl.InvokeIDispatchMember(jsObject, member, flags, methodParams, out result);
                    return new JavascriptResponse(true, result);
                }
                catch (Exception e)
                {
                    Log<Ambits.Browser>.LogException(e, "InvokeJsObjectMethod");
                    return new JavascriptResponse(false, e.Message);
                }
            }
            return null;
        }

        public override void Navigate(string urlString)
        {
            using (new Footprint<Ambits.Browser>(null, ", Url=", urlString))
            {
            _edgeControl.Navigate(urlString);
            }
        }

        /// <summary>
        /// Stores the data so that OnWebResourceRequested can add its POST body and headers to the
        /// matching document request.
        /// </summary>
        public override void Navigate(INavigateData navData)
        {
            using (new Footprint<Ambits.Browser>(null, ", INavigateData.Url=", navData.Url))
            {
            // save _pendingTopLevelNavData so OnWebResourceRequested can add additional Http headers and/or POST data
            _pendingTopLevelNavData = navData;
            _edgeControl.Navigate(navData.Url);
            }
        }

        public override void Refresh(bool completely)
        {
            using (new Footprint<Ambits.Browser>())
            {
                _edgeControl.Reload();
            }
        }

        /// <summary>
        /// Registers the host object that the injected script reaches as
        /// chrome.webview.hostObjects.sync.window_external. A null argument registers an empty
        /// external, so that page scripts still find an object. An object that is not an
        /// IWindowExternal leaves _external null and registers nothing more. ScriptObjectAvailable
        /// from the registered object is re-raised by this control.
        /// </summary>
        public override void SetExternal(object windowExternal)
        {
            using (new Footprint<Ambits.Browser>())
            {
            if (_disposed || _crashed)
            {
                return;
            }

            if (windowExternal == null)
            {
                EmptyWindowExternal emtpyExternal = new EmptyWindowExternal();
                try
                {
                    _edgeControl.AddRemoteObject("window_external", emtpyExternal);
                    Log<Ambits.Browser>.Verbose("Called EdgeWebViewControl.AddRemoteObject(new EmptyWindowExternal()).");
                    emtpyExternal.ScriptObjectAvailable += (object sender, IScriptObjectAvailableEventArgs args) =>
                    {
                        ScriptObjectAvailable?.Invoke(this, args);
                    };
                }
                catch (InvalidComObjectException)
                {
                }
            }

            _external = windowExternal as IWindowExternal;
            if (_external != null)
            {
                _edgeControl.AddRemoteObject("window_external", _external);
                _external.ScriptObjectAvailable += (object sender, IScriptObjectAvailableEventArgs args) =>
                {
                    ScriptObjectAvailable?.Invoke(this, args);
                };
            }
            }
        }

        public override void Stop()
        {
            using (new Footprint<Ambits.Browser>())
            {
                _edgeControl.Stop();
            }
        }

        public override void StopFinding()
        {

        }

        /// <summary>
        /// Asks the page whether it may be left, by navigating to about:blank while beforeunload
        /// dialogs are watched. Pages without real content, and closes started by script, succeed
        /// at once. The first leave per instance registers the dialog events and sends Page.enable,
        /// and only then starts the navigation. OnNavigationComplete reports success, and
        /// OnDevtoolsEvent reports a refusal.
        /// </summary>
        public override void TryLeavePage(Action<bool> completedCallback)
        {
            using (new Footprint<Ambits.Browser>())
            {
            // Null, blank, resource pages and script-initiated closes cannot show a beforeunload
            // dialog here, so they succeed without navigating.
            if (LocationUrl == null || LocationUrl == "about:blank" || LocationUrl.StartsWith("res://") || _closingByScript)
            {
                completedCallback(true);
                return;
            }
            try
            {
                _leaving = true;
                _completedCallback = completedCallback;
                if (!_beforeUnloadEventsRegistered)
                {
                    _edgeControl.RegisterDevToolsProtocolEvent("Page.javascriptDialogOpening");
                    _edgeControl.RegisterDevToolsProtocolEvent("Page.javascriptDialogClosed");
                    new Query(() =>
                    {
                        _edgeControl.QueryDevToolsProtocol("Page.enable", null);
                    },
                    (success, result) =>
                    {
                        if (success)
                        {
                            _beforeUnloadEventsRegistered = true;
                            try
                            {
                                Navigate("about:blank");
                            }
                            catch (InvalidComObjectException)
                            {
                                // edge control already disposed
                            }
                        }
                    }).Submit(_queuedQueries);
                }
                else
                {
                    Navigate("about:blank");
                }
            }
            catch (Exception)
            {
                completedCallback(true);
            }
        }
        }

        // update cookies if session has unsaved changes
        // assert: last navigation has loaded DOM-content
        public Task UpdateCookiesAsync()
        {
            return EdgeCookieProvider.Instance.UpdateCookiesAsync();
        }

        public Task ClearSessionCookiesAsync()
        {
            return EdgeCookieProvider.Instance.ClearSessionCookiesAsync();
        }

        /// <summary>
        /// Converts a cookie expiry given in seconds since the Unix epoch. For example, 86400 gives
        /// one day after the epoch in UTC. Values outside the DateTime range fall back to the epoch
        /// itself.
        /// </summary>
        private static DateTime ConvertSecondsSinceEpoch(double value)
        {
            DateTime result = Epoch;
            try
            {
                result = Epoch.AddSeconds(value);
            }
            catch (Exception)
            {

            }
            return result;
        }

        /// <summary>
        /// Keeps only script results that are JSON string literals, with the outer quotes removed
        /// and escapes left as they are. For example, "\"abc\"" gives abc, while "42", "null" or an
        /// object gives null.
        /// </summary>
        private object ConvertJsResultToObject(String sResult)
        {
            if (sResult != null)
            {
                if (sResult.Length > 1)
                {
                    if (sResult.StartsWith("\"") && sResult.EndsWith("\""))
                    {
                        sResult = sResult.Substring(1, sResult.Length - 2);
                        return sResult;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Scores a rel value. "icon" scores 3 (1 for containing icon plus 2 for an exact match),
        /// "shortcut icon" scores 2, another rel containing icon such as "apple-touch-icon" scores
        /// 1, and unset scores 0.
        /// </summary>
        private int EvaluateFavicon(string purpose)
        {
            int result = 0;
            if (purpose.IsSet())
            {
                purpose = purpose.ToLowerInvariant().Trim();
                if (purpose.Contains("icon"))
                {
                    result++;
                }
                if (purpose == "shortcut icon")
                {
                    result++;
                }
                else if (purpose == "icon")
                {
                    result += 2;
                }
            }
            return result;
        }

        /// <summary>
        /// Returns the position of a term when it occurs before maxIndex, where a maxIndex of 0
        /// means no bound. Otherwise it returns maxIndex. Chained calls therefore yield the
        /// earliest position of several terms, and 0 when none is found.
        /// </summary>
        private int FindBefore(ref string content, string term, int maxIndex)
        {
            int index = content.IndexOf(term, StringComparison.InvariantCultureIgnoreCase);
            if (index < 0)
            {
                return maxIndex;
            }
            if (maxIndex == 0 || index < maxIndex)
            {
                return index;
            }
            return maxIndex;
        }

        /// <summary>
        /// Runs the action on the dispatcher of the first web view's thread, posting it when called
        /// from another thread. Before any web view exists, the action runs inline on the caller's
        /// thread.
        /// </summary>
        internal static void RunOrBeginRun(Action action)
        {
            if (__dispatcher != null && Thread.CurrentThread != __dispatcher.Thread)
            {
                __dispatcher.BeginInvoke(action);
            }
            else
            {
                action();
            }
        }

        /// <summary>
        /// Picks the best non-SVG favicon link. A higher rel score wins. On a tie, where the
        /// current pick has a known size, the candidate wins if it has no size or is closer to 1024
        /// pixels, which is 32x32. For example, a 16x16 pick (256) is kept against 48x48 (2304),
        /// because their distances are 768 and 1280. Relative results are resolved against the
        /// document, and only absolute URLs are announced.
        /// </summary>
        async private void ScanDocumentForFavicon(string docUri, bool firstTry = false)
        {
            if (!"about:blank".Equals(docUri))
            {
                String faviconUrl = "";
                IJavascriptResponse irs = await EvaluateScriptAsync("eval", new object[] { ScanAllFavIconsScript });
                if (!irs.Success)
                {
                    Log.Warn("Executing javascript to find favicon links in document failed with message: " + irs.Result);
                }
                else if (irs.Result != null)
                {
                    try
                    {
                        FavIconLink preferredLink = null;
                        JsonObject resultObj = new JsonObject((string)irs.Result);
                        foreach (JsonObject faviconObj in resultObj.GetAttribute("favicons").Values)
                        {
                            FavIconLink link = new FavIconLink();
                            link.Purpose = (string)faviconObj.GetAttribute("rel").FirstValue;
                            link.Url = (string)faviconObj.GetAttribute("href").FirstValue;
                            link.MimeType = (string)faviconObj.GetAttribute("type").FirstValue;
                            JsonAttribute sizesAttribute = faviconObj.GetAttribute("sizes");
                            if (sizesAttribute != null)
                            {
                                foreach (JsonObject obj in sizesAttribute.Values)
                                {
                                    // JSON.stringify turns the link's sizes token list into an
                                    // object with index keys, so key "0" holds the first size
                                    // only, for example "32x32".
                                    JsonAttribute pixelAttribute = obj.GetAttribute("0");
                                    if (pixelAttribute != null)
                                    {
                                        string pixel = (string)pixelAttribute.FirstValue;
                                        string[] parts = pixel.ToLowerInvariant().Split('x');
                                        if (parts.Length == 2 && int.TryParse(parts[0], out int width) && int.TryParse(parts[1], out int height))
                                        {
                                            link.IconPixels = width * height;
                                        }
                                    }
                                }
                            }
                            if (!link.MimeType.ToLowerInvariant().Contains("/svg"))
                            {
                                if (preferredLink == null)
                                {
                                    preferredLink = link;
                                }
                                else
                                {
                                    int evalCurrent = EvaluateFavicon(link.Purpose);
                                    int evalPreviously = EvaluateFavicon(preferredLink.Purpose);
                                    if (evalCurrent > evalPreviously)
                                    {
                                        preferredLink = link;
                                    }
                                    else if (evalCurrent == evalPreviously && preferredLink.IconPixels > 0)
                                    {
                                        int preferred = 1024;
                                        if (link.IconPixels == 0 || System.Math.Abs(link.IconPixels - preferred) < System.Math.Abs(preferredLink.IconPixels - preferred))
                                        {
                                            preferredLink = link;
                                        }
                                    }
                                }
                            }
                        }
                        if (preferredLink != null)
                        {
                            faviconUrl = preferredLink.Url;
                        }
                    }
                    catch (Exception) { /* Do not break for incomplete html.head */ }
                }
                // When no link is found on the first try, one retry is scheduled for a second
                // later, but only if the same document is still shown. The default /favicon.ico is
                // announced in the meantime, and the retry may announce a better icon.
                if (faviconUrl == "")
                {
                    if (firstTry)
                    {
                        Task.Delay(1000).ContinueWith(
                            (Task previousTask) =>
                            {
                                _edgeControl?.BeginInvoke(
                                    new Action(() =>
                                    {
                                        // Only check if top level document is still present.
                                        if (docUri == LocationUrl)
                                        {
                                            ScanDocumentForFavicon(docUri, false);
                                        }
                                    }
                                    )
                                );
                            }
                        );
                    }
                    faviconUrl = "/favicon.ico"; // Default 
                }
                if (Uri.IsWellFormedUriString(faviconUrl, UriKind.Relative) && Uri.IsWellFormedUriString(docUri, UriKind.Absolute) && docUri.StartsWith("http"))
                {
                    faviconUrl = new Uri(new Uri(docUri), faviconUrl).AbsoluteUri;
                }
                if (Uri.IsWellFormedUriString(faviconUrl, UriKind.Absolute))
                {
                    FaviconUrlChanged?.Invoke(this, new WebResourceEventArgs(faviconUrl, true));
                }
            }
        }

        /// <summary>
        /// Adds the script to the queue and executes it at once only if the queue was empty.
        /// Otherwise OnScriptFinished starts it when its turn comes.
        /// </summary>
        private void SubmitScript(Script script)
        {
            using (new Footprint<Ambits.Browser>())
            {
                _queuedScripts.Add(script);
                if (_queuedScripts.Count == 1)
                {
                    SafeExecuteScript(script.Source);
                }
            }
        }

        /// <summary>
        /// If the native COM object is already gone, a failed finish is simulated, so the queue
        /// moves on and the script's awaiter still completes.
        /// </summary>
        private void SafeExecuteScript(string source)
        {
            try
            {
                _edgeControl.ExecuteScript(source);
            }
            catch (InvalidComObjectException)
            {
                OnScriptFinished(this, new AxEdgeAxControl.IEdgeControlEvents_OnScriptFinishedEvent(source, null, true));
            }
        }

        /// <summary>
        /// Collects all cookies through the query queue and parses them on a pool thread. Each
        /// cookie is passed to the cookie provider together with the page URL and a rebuilt JSON
        /// form. The returned task completes whether or not the query succeeded.
        /// </summary>
        internal Task InternalUpdateCookiesAsync()
        {
            using (new Footprint<Ambits.Browser>())
            {
                Task resultTask = new Task(() => { });
                Query updateCookiesQuery = new Query(
                    () =>
                    {
                        try
                        {
                            _edgeControl.QueryAllCookies();
                        }
                        catch (InvalidComObjectException)
                        {
                            // A failed finish is simulated for a vanished native control, so the
                            // queue does not stall on this query.
                            OnQueryFinished(null, new AxEdgeAxControl.IEdgeControlEvents_OnQueryFinishedEvent(null, true));
                        }
                    },
                    (success, result) =>
                    {
                        Task.Run(() =>
                        {
                            using (new Footprint<Ambits.Browser>(null, "UpdateCookies.Parse"))
                            {
                                if (success)
                                {
                                    EdgeCookieProvider.Instance.OnCookiesCollected();
                                    Uri.TryCreate(LocationUrl, UriKind.Absolute, out Uri locationUri);
                                    JsonObject resultObj = new JsonObject(result);
                                    foreach (JsonObject cookieObj in resultObj.GetAttribute("cookies").Values)
                                    {
                                        Cookie cookie = new Cookie();
                                        cookie.Name = (string)cookieObj.GetAttribute("name").FirstValue;
                                        cookie.Value = (string)cookieObj.GetAttribute("value").FirstValue;
                                        cookie.Path = (string)cookieObj.GetAttribute("path").FirstValue;
                                        cookie.Domain = (string)cookieObj.GetAttribute("domain").FirstValue;
                                        cookie.Secure = (bool)cookieObj.GetAttribute("secure").FirstValue;
                                        cookie.HttpOnly = (bool)cookieObj.GetAttribute("httpOnly").FirstValue;
                                        string expires = (string)cookieObj.GetAttribute("expires").FirstValue;
                                        // Only positive, parseable expiry seconds set Expires.
                                        // Session cookies keep the default value of the Cookie
                                        // class.
                                        if (double.TryParse(expires, NumberStyles.Float, CultureInfo.InvariantCulture, out double expiresSeconds) && expiresSeconds > 0d)
                                        {
                                            cookie.Expires = ConvertSecondsSinceEpoch(expiresSeconds);
                                        }
                                        // The expiry text is inserted without quotes, so it
                                        // remains a JSON number, as it was in the native result.
                                        string cookieJson = "{\"name\":\"" + cookie.Name + "\",\"value\":\"" + cookie.Value + "\",\"path\":\"" + cookie.Path + "\",\"domain\":\"" + cookie.Domain + "\",\"secure\":" + (cookie.Secure ? "true" : "false") + ",\"httpOnly\":" + (cookie.HttpOnly ? "true" : "false") + ",\"expires\":" + expires + "}";
                                        EdgeCookieProvider.Instance.AddCookie(locationUri, cookie, cookieJson);
                                    }
                                }
                                resultTask.Start();
                            }
                        });
                    }
                );
                updateCookiesQuery.Submit(_queuedQueries);
                return resultTask;
            }
        }

        /// <summary>
        /// A candidate icon from the page. IconPixels is width times height of the first declared
        /// size, or 0 when no size is given.
        /// </summary>
        private class FavIconLink
        {
            internal string Purpose;
            internal string Url;
            internal string MimeType;
            internal int IconPixels;
        }

        /// <summary>
        /// A queued unit of native work whose result arrives later through OnQueryFinished. Perform
        /// starts the work, and Finished hands the result to the callback. Submit marshals to the
        /// dispatcher thread, so each list is only changed on one thread.
        /// </summary>
        internal class Query
        {
            internal delegate void ExecOnFinish(bool success, string result);

            private ExecOnFinish ProcessResult;

            internal System.Action Perform { get; private set; }

            internal Query(System.Action query, ExecOnFinish processResult)
            {
                Perform = query;
                ProcessResult = processResult;
            }

            internal void Finished(bool success, string result)
            {
                ProcessResult(success, result);
            }

            /// <summary>
            /// Adds the query and performs it at once only when it is the only entry. Otherwise it
            /// waits until OnQueryFinished promotes it.
            /// </summary>
            internal void Submit(List<Query> queue)
            {
                using (new Footprint<Ambits.Browser>())
                {
                EdgeBrowserCtrl.RunOrBeginRun(
                    () =>
                    {
                        queue.Add(this);
                        if (queue.Count == 1)
                        {
                            try
                            {
                                Perform();
                            }
                            catch (Exception e)
                            {
                                Log<Ambits.Browser>.LogException(e, "Submit EdgeBrowserCtrl query");
                                // If Perform throws, the queue is emptied, including any queries
                                // added after this one, and only this query's callback is called,
                                // with the exception message.
                                queue.Clear();
                                Finished(false, e.Message);
                            }
                        }
                    }
                );
                }
            }
        }

        /// <summary>
        /// A script waiting for its result. The Awaiter task is created unstarted and reads the
        /// result fields that Finished sets just before starting it.
        /// </summary>
        internal class Script
        {
            private bool Success;
            private object Result;

            internal string Source { get; private set; }

            internal Task<IJavascriptResponse> Awaiter { get; private set; }

            internal Script(string scriptSource)
            {
                Source = scriptSource;
                Awaiter = new Task<IJavascriptResponse>(() =>
                {
                    return GetScriptResponse();
                });
            }

            private IJavascriptResponse GetScriptResponse()
            {
                return new JavascriptResponse(Success, Result);
            }

            internal void Finished(bool success, object result)
            {
                Success = success;
                Result = result;
                Awaiter.Start();
            }
        }

        /// <summary>
        /// A small JSON reader for native results and web messages. A value is a string's raw text
        /// (escapes are not decoded), a boolean, or a number kept as its text. An object holds
        /// named attributes, and arrays appear only as the Values of an attribute.
        /// </summary>
        internal class JsonObject
        {
            private object _value = "";

            internal object Value
            {
                get { return _value; }
            }

            private Dictionary<string, JsonAttribute> _attributes = null;

            /// <summary>
            /// Accepts messages in escaped or quoted form. If the first quote is preceded by a
            /// backslash, every \" becomes ". If the whole text is a quoted string, the outer
            /// quotes are removed and each escaping backslash is dropped. For example,
            /// "{\"command\":\"x\"}" becomes {"command":"x"}.
            /// </summary>
            internal JsonObject(string source)
            {
                int pos = source.IndexOf('\"');
                if (pos > 0 && source[pos - 1] == '\\')
                {
                    source = source.Replace("\\\"", "\"");
                }
                else if (pos == 0 && source.EndsWith("\""))
                {
                    source = source.Substring(1, source.Length - 2);
                    int offset = source.IndexOf('\\');
                    // The search resumes one character after the removed backslash, so an escaped
                    // backslash keeps one copy. For example, a\\b becomes a\b.
                    while (offset >= 0 && offset < source.Length)
                    {
                        source = source.Substring(0, offset) + source.Substring(offset + 1);
                        offset = source.IndexOf('\\', offset + 1);
                    }
                }
                pos = 0;
                Parse(ref source, ref pos);
            }

            internal JsonObject(ref string source, ref int pos)
            {
                Parse(ref source, ref pos);
            }

            /// <summary>
            /// A position-based scanner that shares the source and position with nested attributes.
            /// Outside an object, a '{' opens an object, a quote starts a string, and true, false
            /// or a number form a scalar. Inside an object, whitespace is skipped, '}' ends the
            /// object, and anything else starts an attribute.
            /// </summary>
            private void Parse(ref string source, ref int pos)
            {
                bool in_obj = false;
                int in_val = -1;
                while (pos < source.Length)
                {
                    if (in_val == -1)
                    {  // not inside value
                        if (!in_obj)
                        {
                            if (source[pos] == '{')
                            {
                                in_obj = !in_obj;
                                ++pos;
                            }
                            else if (source[pos] == '\"')
                            {
                                ++pos;
                                in_val = pos;
                            }
                            else
                            {
                                if (source.IndexOf("false", pos) == pos)
                                {
                                    _value = false;
                                    pos += 5;
                                    return;
                                }
                                else if (source.IndexOf("true", pos) == pos)
                                {
                                    _value = true;
                                    pos += 4;
                                    return;
                                }
                                else if (char.IsNumber(source[pos]) || source[pos] == '+' || source[pos] == '-')
                                {
                                    for (int offset = pos; offset < source.Length; ++offset)
                                    {
                                        if (!char.IsNumber(source[offset]) && source[offset] != '.' && source[offset] != 'E' &&
                                            source[offset] != 'e' && source[offset] != '+' && source[offset] != '-')
                                        {
                                            String number = source.Substring(pos, offset - pos);
                                            double val;
                                            if (double.TryParse(number, out val))
                                            {
                                                _value = number;
                                            }
                                            pos = offset;
                                            return;
                                        }
                                    }
                                }
                            }
                        }
                        else
                        {
                            if (source[pos] == '}')
                            {
                                ++pos;
                                return;
                            }
                            else if (char.IsWhiteSpace(source[pos]))
                            {
                                ++pos;
                            }
                            else
                            {
                                JsonAttribute attr = new JsonAttribute(ref source, ref pos);
                                if (attr.Name != null)
                                {
                                    if (_attributes == null)
                                    {
                                        _attributes = new Dictionary<string, JsonAttribute>();
                                    }
                                    _attributes.Add(attr.Name, attr);
                                }
                            }
                        }
                    }
                    else
                    {
                        // A string ends at a quote that is not preceded by a backslash. The raw
                        // text between the quotes becomes the value.
                        if (source[pos] == '\"' && source[pos - 1] != '\\')
                        {
                            _value = source.Substring(in_val, pos - in_val);
                            ++pos;
                            return;
                        }
                        ++pos;
                    }
                }
            }

            /// <summary>
            /// Returns null for a missing name, so callers either use ?. or let a missing attribute
            /// throw inside their own try block.
            /// </summary>
            internal JsonAttribute GetAttribute(string name)
            {
                if (_attributes?.ContainsKey(name) == true)
                {
                    return _attributes[name];
                }
                return null;
            }
        }

        /// <summary>
        /// One "name": value pair. Values holds the parsed element or array elements, and Value
        /// holds the raw source text of the value. FirstValue throws when nothing was parsed, which
        /// the message and cookie handlers catch.
        /// </summary>
        internal class JsonAttribute
        {
            internal string Name { get; private set; }
            internal JsonObject[] Values { get; private set; }

            private object _value = "";

            internal JsonAttribute(ref string source, ref int pos)
            {
                Parse(ref source, ref pos);
            }

            internal object FirstValue
            {
                get { return Values[0].Value; }
            }

            internal object Value
            {
                get { return _value; }
            }


            private void Parse(ref string source, ref int pos)
            {
                List<JsonObject> values = new List<JsonObject>();
                int in_val = -1;
                while (pos < source.Length)
                {
                    if (in_val == -1)
                    {
                        if (source[pos] == '\"')
                        {
                            in_val = pos + 1;
                        }
                    }
                    else
                    {
                        if (source[pos] == '\"' && source[pos - 1] != '\\')
                        {
                            Name = source.Substring(in_val, pos - in_val);
                            ++pos;
                            break;
                        }
                    }
                    ++pos;
                }
                // The name is followed by the colon separator, and the value starts after it.
                pos = source.IndexOf(':', pos);
                bool withinArray = false;
                if (pos > 0)
                {
                    ++pos;

                    int beginValue = pos;

                    // A '[' starts array mode, in which commas are skipped. A ']' ends the array.
                    // Outside an array, a ',' or '}' ends the value without consuming it, so the
                    // enclosing object sees it.
                    while (pos < source.Length)
                    {
                        if (source[pos] == '[')
                        {
                            withinArray = true;
                            ++pos;
                        }
                        else if (source[pos] == ']' && withinArray)
                        {
                            ++pos;
                            break;
                        }
                        else if (source[pos] == ',')
                        {
                            if (!withinArray)
                            {
                                break;
                            }
                            ++pos;
                        }
                        else if (source[pos] == '}')
                        {
                            break;
                        }
                        else if (char.IsWhiteSpace(source[pos]))
                        {
                            ++pos;
                        }
                        else
                        {
                            values.Add(new JsonObject(ref source, ref pos));
                        }
                    }
                    // The raw value text runs from after the colon to the stop position. For
                    // example, "message":{"a":1},"x":2 gives {"a":1}, which
                    // post_windowproxy_message forwards unchanged.
                    int endValue = (pos > source.Length) ? source.Length : pos;
                    _value = source.Substring(beginValue, endValue - beginValue);
                }
                Values = values.ToArray();
            }
        }

        /// <summary>
        /// Cast from the native integer context, so the member order matters: All is 0, Document is
        /// 1, and so on.
        /// </summary>
        private enum WebResourceContext
        {
            All,
            Document,
            Stylesheet,
            Image,
            Media,
            Font,
            Script,
            XmlHttpRequest,
            Fetch
        };
    }
}
