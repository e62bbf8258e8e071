using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace dramevel.nw.nwbc.browser.external
{
    /// <summary>
    ///   Basic interactions for NWBC browser and remote browser service. Do not use this interface to create the browser.
    /// </summary>
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [ComVisible(true)]
    public interface IRemoteBrowser
    {
        /// <summary>
        ///   Main window handle
        /// </summary>
        IntPtr MainWindowHandle { get; }

        /// <summary>
        ///   Try to tab into the web view.
        /// </summary>
        bool TabInto();

        /// <summary>
        /// Because this interface is IUnknown-based, the order in which members are declared fixes
        /// each one's vtable slot. Inserting, removing or reordering members breaks callers built
        /// against the current layout, so new members belong at the end.
        /// </summary>
        bool FocusRequested { get; set; }

        string NativeBrowserMonikerName { get; }

        bool IsAlive { get; }

        /// <summary>
        ///   Sets values that browser instance has initialized with. The idea is that NWBC instance that has been created
        ///   earlier and is not used calls this method to set values to initial state.
        /// </summary>
        void Reset();

        bool Busy { get; }

        bool CanGoBack { get; }

        string BrowserEngine { get; }

        string BrowserVersion { get; }

        string DocumentTitle { get; }

        double DpiScaleFactor { get; set; }

        bool EnableElementEvents { get; set; }

        /// <summary>
        /// Write-only, so the current font size cannot be read back through this interface.
        /// </summary>
        FontSize FontSize { set; }

        bool IgnoreScriptErrors { get; set; }

        string LocationUrl { get; }

        int OpticalZoom { get; set; }

        string ReadyState { get; }

        string DocumentMonikerName { get; }

        SecurityEncryptionLevel SecurityLevel { get; }

        string DebugToolsType { get; }

        bool HasOpener { get; set; }

        bool EnableEmulationModeInjection { get; set; }

        bool UseOriginalUserAgentForStandardmodes { get; set; }

        uint SecurityFlagsForTrustedZone { get; set; }

        /// <summary>
        /// Declared here instead of inherited from IDisposable because COM interop leaves base
        /// interfaces out of this vtable, so only this way can COM callers reach it.
        /// </summary>
        void Dispose();

        void ExecuteScript(string script);

        IJavascriptResponse EvaluateScript(string name, object[] parameters);

        string GetDocumentText();

        IJavascriptResponse InvokeJsObjectMethod(object jsObject, string methodName, object[] methodParams);

        void Navigate(string urlString);

        /// <summary>
        /// Both Navigate overloads occupy their own slots in declaration order.
        /// </summary>
        void Navigate(INavigateData navData);

        void Refresh(bool completely);

        void Back();

        void SetExternal(object windowExternal);

        void Stop();

        void TryLeavePage();

        /// <summary>
        /// The browser trace level and the HTTP interceptor trace level are set independently.
        /// </summary>
        void SetTraceLevel(int traceLevel, int httpInterceptorTraceLevel);

        string EmulationMode { get; set; }

        void SetDefaultEmulationMode(string mode);

        void SetCacheLocation(string location);
    }
}
