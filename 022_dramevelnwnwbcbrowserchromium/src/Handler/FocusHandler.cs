using dramevel.nw.nwbc.browser.chromium.util;
using CefSharp;
using System;

namespace dramevel.nw.nwbc.browser.chromium.Handler
{
    /// <summary>
    /// Class to handle events related to focus.
    /// The methods of this class will be called on the UI thread.
    /// </summary>
    public class FocusHandler : IFocusHandler
    {
        /// <summary>
        /// TabOut is used to set the default method to invoke when tab out is reached
        /// bool is true if forward navigation and false if reverse navigation.
        /// </summary>
        public Action<bool> TabOut;

        /// <summary>
        /// event cefsharp to notifiy that the control got focus.
        /// </summary>
        /// <param name="chromiumWebBrowser">Control that raised the event.</param>
        /// <param name="browser">Browser instance</param>
        public void OnGotFocus(IWebBrowser chromiumWebBrowser, IBrowser browser)
        {
            // Only traced; focus arriving in the browser triggers no application callback.
            Settings.WriteAdvancedVerboseTrace("OnGotFocus => Chromium control has received focus", 0);
        }

        /// <summary>
        /// Called when the browser component is requesting focus.
        /// </summary>
        /// <param name="chromiumWebBrowser">Control that raised the event.</param>
        /// <param name="browser"> Browser instance</param>
        /// <param name="source">The FocusSource enum indicates where the focus originated.
        /// OnSetFocus always returns false to allow focus to be set.
        /// </param> 
        public bool OnSetFocus(IWebBrowser chromiumWebBrowser, IBrowser browser, CefFocusSource source)
        {
            Settings.WriteAdvancedVerboseTrace("OnSetFocus => Chromium control is requesting the focus. CefFocusSource = " + source, 0);
            // Returning false lets the browser take focus for every source, including focus
            // requested by page script.
            return false;
        }

        /// <summary>
        /// called when the browser component is about to lose focus.
        /// </summary>
        /// <param name="chromiumWebBrowser">Control that raised the event.</param>
        /// <param name="next"> will be true if the browser is giving focus to the next
        /// component and false if the browser is giving focus to the previous
        /// component.</param>
        public void OnTakeFocus(IWebBrowser chromiumWebBrowser, IBrowser browser, bool next)
        {
            Settings.WriteAdvancedVerboseTrace("OnTakeFocus => Chromium control is about to lose the focus", 0);
            // The direction is passed through unchanged: true means the next component should get
            // focus, false the previous one.
            TabOut?.Invoke(next);
        }
    }
}
