using CefSharp;
using CefSharp.Structs;
using System;

namespace dramevel.nw.nwbc.browser.chromium.Handler
{
    /// <summary>
    /// Implement this interface to handle events related to find results.The methods of this
    /// class will be called on the UI thread.Methods are called on the browser Cef.ResultTaskFactory.
    /// </summary>
    public class FindHandler : IFindHandler
    {
        /// <summary>
        /// FindResultFinished is used to set the default method to notify when find has finished
        /// </summary>
        public Action<IWebBrowser, int, int, Rect> FindResultFinished;
        /// <summary>
        /// OnFindResult event handler.
        /// Method that will be called on updates to find results.
        /// </summary>
        /// <param name="chromiumWebBrowser">Control that raised the event.</param>
        /// <param name="browser">browser instance</param>
        /// <param name="identifier">the identifier for this match set.</param>
        /// <param name="count">the number of matching instances. </param>
        /// <param name="selectionRect">Bounding rectangle for matched text.</param>
        /// <param name="activeMatchOrdinal">the active match ordinal(the index into the match set)</param>
        /// <param name="finalUpdate">true if this is the last find notification.</param>
        public void OnFindResult(IWebBrowser chromiumWebBrowser, IBrowser browser, int identifier, int count, Rect selectionRect,
            int activeMatchOrdinal, bool finalUpdate)
        {
            // Intermediate updates are dropped, so listeners see only the final count, never a
            // running total while the search is still in progress.
            if (finalUpdate)
            {
                // The argument order here (count, then active ordinal, then rect) differs from the
                // callback's parameter order, so a subscriber must read them in this order.
                FindResultFinished?.Invoke(chromiumWebBrowser, count, activeMatchOrdinal, selectionRect);
            }
        }
    }
}
