using CefSharp;
using System;

namespace dramevel.nw.nwbc.browser.chromium.Handler
{
    /// <summary>
    /// Class to chandle JavaScritp dialogs
    /// The methods of this class will be called on the UI thread.
    /// </summary>
    public class JsDialogHandler : IJsDialogHandler
    {
        /// <summary>
        /// JsBeforeUnload is used to set the default method to be notified when a JavaScript
        /// beforeunload dialog would alert.
        /// </summary>
        public Action JsBeforeUnload;

        /// <summary>
        /// Method that will be called when a JavaScript dialog would alert.
        /// </summary>
        /// <param name="chromiumWebBrowser">Control that raised the event.</param>
        /// <param name="browser">Browser object.</param>
        /// <param name="originUrl">Controls origins url.</param>
        /// <param name="dialogType">the dialog type.</param>
        /// <param name="messageText">the title text shown for the dialog.</param>
        /// <param name="defaultPromptText">the default value for a prompt dialog</param>
        /// <param name="callback">IJsDialogCallback object used to execute the dialog and send the result when it's closed</param>
        /// <param name="suppressMessage"> input and output value that suppresses the messages, always false</param>
        public bool OnJSDialog(IWebBrowser chromiumWebBrowser, IBrowser browser, String originUrl, CefJsDialogType dialogType,
            String messageText, String defaultPromptText, IJsDialogCallback callback, ref bool suppressMessage)
        {
            // Returning false with suppressMessage left untouched leaves alert, confirm and prompt
            // to the browser's default handling.
            return false;
        }

        /// <summary>
        /// Callback to display a JavaScript "beforeunload" dialog
        /// </summary>
        /// <param name="chromiumWebBrowser">Control that raised the event</param>
        /// <param name="browser">Browser object</param>
        /// <param name="message">the dialogs message</param>
        /// <param name="isReload">set to true if beforeunload() was raised because of an 
        /// attempted reload/refresh</param>
        /// <param name="callback">callback object</param>
        public bool OnBeforeUnloadDialog(IWebBrowser chromiumWebBrowser, IBrowser browser, string message,
            bool isReload, IJsDialogCallback callback)
        {
            // The listener is notified before the browser's default handling runs; it gets no
            // message text and cannot answer the dialog.
            JsBeforeUnload?.Invoke();
            // False keeps the default beforeunload behavior, so the callback object is never used
            // here.
            return false;
        }

        /// <summary>
        /// Called to reset the dialog state for the browser.
        /// </summary>
        /// <param name="chromiumWebBrowser">Control that raised the event</param>
        /// <param name="browser">Browser object</param>
        public void OnResetDialogState(IWebBrowser chromiumWebBrowser, IBrowser browser)
        {
        }

        /// <summary>
        /// Called when the dialog has been closed.
        /// </summary>
        /// <param name="chromiumWebBrowser">Control that raised the event</param>
        /// <param name="browser">Browser object</param>
        public void OnDialogClosed(IWebBrowser chromiumWebBrowser, IBrowser browser)
        {
        }
    }
}
