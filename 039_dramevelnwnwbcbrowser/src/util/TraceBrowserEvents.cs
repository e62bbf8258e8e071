/*
 * Sends an IE-style browser control's navigation events and document input events to the debug
 * trace. Install adds seven static handlers to one browser, and UnInstall removes the same seven,
 * so the two calls belong in pairs on the same browser. Otherwise the handlers stay attached and
 * keep tracing. The handlers hold no state of their own, so one set serves any number of browsers.
 */
namespace dramevel.nw.nwbc.browser.util
{
    using System;
    using dramevel.nw.nwbc.browser.api;
    using dramevel.nw.nwbc.browser.events;
    using dramevel.nw.nwbc.util.trace;

    /// <summary>Writes the navigation and element events of an IE-style browser control to the trace.</summary>
    public static class TraceBrowserEvents
    {
        public static void Install(IWebBrowserCtrl browser)
        {
            browser.BeforeNavigate2 += OnBeforeNavigate2;
            browser.NavigateComplete2 += OnNavigateComplete2;
            browser.DocumentComplete += OnDocumentComplete;
            browser.NavigateError += OnNavigateError;
            // The key-up, mouse-up and click events share one handler, so the trace line shows
            // only the event object, not which of the three fired.
            browser.DocumentKeyUp += OnElementEvent;
            browser.DocumentMouseUp += OnElementEvent;
            browser.DocumentClick += OnElementEvent;
        }

        public static void UnInstall(IWebBrowserCtrl browser)
        {
            browser.BeforeNavigate2 -= OnBeforeNavigate2;
            browser.NavigateComplete2 -= OnNavigateComplete2;
            browser.DocumentComplete -= OnDocumentComplete;
            browser.NavigateError -= OnNavigateError;
            browser.DocumentKeyUp -= OnElementEvent;
            browser.DocumentMouseUp -= OnElementEvent;
            browser.DocumentClick -= OnElementEvent;
        }

        private static void OnBeforeNavigate2(object sender, beforeNavigate2EventArgs e) => Log.Debug("BeforeNavigate2: ", e.Url, " frame=", e.TargetFrameName);
        private static void OnNavigateComplete2(object sender, navigateComplete2EventArgs e) => Log.Debug("NavigateComplete2: ", e.Url);
        private static void OnDocumentComplete(object sender, documentCompleteEventArgs e) => Log.Debug("DocumentComplete: ", e.Url);
        /// <summary>
        /// StatusCode need not be an HTTP status; it can be a browser code such as
        /// HttpStatusCodes.INET_E_RESOURCE_NOT_FOUND.
        /// </summary>
        private static void OnNavigateError(object sender, navigateErrorEventArgs e) => Log.Debug("NavigateError: ", e.Url, " status=", e.StatusCode);
        private static void OnElementEvent(object sender, MSHtmlEventArgs e) => Log.Debug("Element event: ", e.EventObj);
    }
}
