using CefSharp;
using System;

namespace dramevel.nw.nwbc.browser.chromium.Handler
{
    /// <summary>
    /// Class to handle events for loading. Methods are called on the browser
    /// Cef.ResultTaskFactory. The State of the received events (OnLoaded) are ontained
    /// by the control.
    /// </summary>
    public class LoadHandler : ILoadHandler
    {
        #region Handler Member

        /// <summary>
        /// OnFrameLoadingStateChangedCefSharp to default method a called for a loading event.
        /// This method was already implemented in the cefsharp browsercontrol so I have changed
        /// the name to differentiate.
        /// </summary>
        public Action<IWebBrowser, LoadingStateChangedEventArgs> OnFrameLoadingStateChangedCefSharp;
        /// <summary>
        /// OnFrameLoadStartCefSharp to default method a called for a loading event when the frame started to load.
        /// This method was already implemented in the cefsharp browsercontrol so I have changed
        /// the name to differentiate.
        /// </summary>
        public Action<IWebBrowser, FrameLoadStartEventArgs> OnFrameLoadStartCefSharp;
        /// <summary>
        /// OnFrameLoadEndCefSharp to default method a called for a loading event when the frame loaded.
        /// This method was already implemented in the cefsharp browsercontrol so I have changed
        /// the name to differentiate.
        /// </summary>
        public Action<IWebBrowser, FrameLoadEndEventArgs> OnFrameLoadEndCefSharp;
        /// <summary>
        /// OnLoadErrorCefSharp to default method a called for a loading event when load was finished with error.
        /// This method was already implemented in the cefsharp browsercontrol so I have changed
        /// the name to differentiate.
        /// </summary>
        public Action<IWebBrowser, LoadErrorEventArgs> OnFrameLoadErrorCefSharp;

        /// <summary>
        /// called when the browser loading state has changed. isLoading->true when loading false
        /// if not loading. False when not loading and paged loaded.
        /// <see cref="ChromiumBrowserCtrl.OnLoadingStateChange(object, LoadingStateChangedEventArgs)">
        /// ChromiumBrowserCtrl.OnLoadingStateChange(object, LoadingStateChangedEventArgs)</see> for state handling<remarks>
        /// when doing a back or forward navigation onLoadingStateChange
        /// does not get fired, this is only for new page loading<remarks>
        /// </summary>
        /// <param name="browserControl">Control that raised the event.</param>
        /// <param name="loadingStateChangedArgs">StateChangedArgs object</param>
        public void OnLoadingStateChange(IWebBrowser browserControl, LoadingStateChangedEventArgs loadingStateChangedArgs)
        {
            OnFrameLoadingStateChangedCefSharp?.Invoke(browserControl, loadingStateChangedArgs);
        }
		
        /// <summary>
        /// Called when a frame started to load.
        /// Loading- done via load button not back or forward.
        /// </summary>
        /// <param name="browserControl">Control that raised the event.</param>
        /// <param name="frameLoadStartArgs">FrameLoadStartEventArgs object</param>
        public void OnFrameLoadStart(IWebBrowser browserControl, FrameLoadStartEventArgs frameLoadStartArgs)
        {
            OnFrameLoadStartCefSharp?.Invoke(browserControl, frameLoadStartArgs);
        }

        /// <summary>
        /// called when a frame finished loading.
        /// <see cref="ChromiumBrowserCtrl.OnFrameLoadEnd(object, FrameLoadEndEventArgs)">
        /// ChromiumBrowserCtrl.OnFrameLoadEnd(object, FrameLoadEndEventArgs)</see>
        /// </summary>
        /// <param name="browserControl">Control that raised the event.</param>
        /// <param name="frameLoadEndArgs">FrameLoadStartEventArgs object</param>
        public void OnFrameLoadEnd(IWebBrowser browserControl, FrameLoadEndEventArgs frameLoadEndArgs)
        {
            OnFrameLoadEndCefSharp?.Invoke(browserControl, frameLoadEndArgs);
        }

        /// <summary>
        /// Called when a load failed or was canceled.
        /// </summary>
        /// <param name="browserControl">Control that raised the event.</param>
        /// <param name="loadErrorArgs">LoadErrorEventArgs object</param>
        public void OnLoadError(IWebBrowser browserControl, LoadErrorEventArgs loadErrorArgs)
        {
            OnFrameLoadErrorCefSharp?.Invoke(browserControl, loadErrorArgs);
        }
		#endregion
    }
}
