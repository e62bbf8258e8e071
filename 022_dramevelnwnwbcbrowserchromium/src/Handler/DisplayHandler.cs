/*
 * Implements CefSharp's display callbacks by forwarding address, title and favicon changes to
 * public delegate fields that callers may assign. The other callbacks do nothing, and those
 * returning bool return false, so CEF keeps its default handling.
 */
using CefSharp;
using CefSharp.Enums;
using CefSharp.Structs;
using System;
using System.Collections.Generic;

namespace dramevel.nw.nwbc.browser.chromium.Handler
{
    public class DisplayHandler : IDisplayHandler
    {
        /// <summary>
        /// Each delegate is optional. Because of the ?. invoke, a null field makes the matching
        /// callback a no-op.
        /// </summary>
        public Action<IWebBrowser, IList<string>> FaviconUrlChange;
        public Action<IWebBrowser, TitleChangedEventArgs> TitleChanged;
        public Action<IWebBrowser, AddressChangedEventArgs> AddressChanged;

        public void OnAddressChanged(IWebBrowser browserControl, AddressChangedEventArgs addressChangedArgs)
        {
            AddressChanged?.Invoke(browserControl, addressChangedArgs);
        }

        public bool OnAutoResize(IWebBrowser chromiumWebBrowser, IBrowser browser, Size newSize)
        {
            // Returning false tells CEF the event was not handled here, so its default behaviour
            // applies. The same holds for the cursor, tooltip and console callbacks below.
            return false;
        }

        public bool OnCursorChange(
            IWebBrowser chromiumWebBrowser,
            IBrowser browser,
            IntPtr cursor,
            CursorType type,
            CursorInfo customCursorInfo)
        {
            return false;
        }

        public void OnTitleChanged(IWebBrowser browserControl, TitleChangedEventArgs titleChangedArgs)
        {
            TitleChanged?.Invoke(browserControl, titleChangedArgs);
        }
        
        public void OnFaviconUrlChange(IWebBrowser browserControl, IBrowser browser, IList<string> urls)
        {
            // Only the browser control and the URL list are passed on. The IBrowser argument is
            // not forwarded, unlike in the CEF callback.
            FaviconUrlChange?.Invoke(browserControl, urls);
        }

        public void OnFullscreenModeChange(
            IWebBrowser browserControl,
            IBrowser browser,
            bool fullscreen)
        {
        }

        public void OnLoadingProgressChange(
            IWebBrowser chromiumWebBrowser,
            IBrowser browser,
            double progress)
        {
        }

        public bool OnTooltipChanged(
            IWebBrowser chromiumWebBrowser,
            ref string text)
        {
            return false;
        }

        public void OnStatusMessage(
            IWebBrowser browserControl,
            StatusMessageEventArgs statusMessageArgs)
        {
        }

        public bool OnConsoleMessage(
            IWebBrowser browserControl,
            ConsoleMessageEventArgs consoleMessageArgs)
        {
            return false;
        }
    }
}
