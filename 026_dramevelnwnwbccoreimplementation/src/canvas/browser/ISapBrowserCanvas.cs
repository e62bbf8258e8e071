using System.Collections.Generic;

namespace dramevel.nw.nwbc.core.implementation.canvas.browser
{
    /// <summary>
    /// Browser canvas operations: zoom, log-off, search providers, script error handling and the
    /// HTTP interceptor.
    /// </summary>
    public interface ISapBrowserCanvas
    {
        int BrowserZoom { get; set; }

        bool IsZoomChangedByMouseWheel{ get;}

        void ResetZoomToDefault();

        void SendLogOffUrl(string logoffUrl, bool shutdown);

		List<string> OpenSearchProviderUrls { get; }

        /// <summary>
        /// When set to true, JavaScript errors on the page are ignored.
        /// </summary>
        void SetIgnoreJavascriptErrors(bool ignoreErrors);

        /// <summary>
        /// Toggle the http interceptor functionality on or off.
        /// </summary>
        /// <param name="bStart">true - to start the http interceptor, false to turn it off.</param>
        void ToggleHttpInterceptor(bool bStart);

        void ReleaseWindowExternal();
    }
}
