using dramevel.nw.nwbc.browser.chromium.util;
using dramevel.nw.nwbc.util;
using CefSharp;
using CefSharp.WinForms;
using System;
using System.Drawing;

namespace dramevel.nw.nwbc.browser.chromium.Handler
{
    /// <summary>
    /// The BeforePopup() and CanClose() methods of the LifeSpanHandler must return true or
    /// false synchronously. Return value will be delivered to other browser processes.
    /// The "BeforeClose" event is a lifecycle event. Documented to be executed on the CEF UI thread.
    /// The window factory methods BeforePopup() will be called on the CEF IO thread.
    /// </summary>
    public class LifeSpanHandler : ILifeSpanHandler
    {
        #region Member

        /// <summary>
        /// BeforePopup is used to set the default method to be notified when a url is requested
        /// to open in a new window or tab
        /// </summary>
        public Func<string, string, IWindowInfo, bool, BeforePopupResult> BeforePopup;
        /// <summary>
        /// BeforeClose is used to set the default method to destroy the embedded browser
        /// </summary>
        public Action<IBrowser> BeforeClose;
        /// <summary>
        /// CanClose is used to set the default method to inform whether the embedded browser can be closed
        /// </summary>
        public Func<IBrowser, bool> CanClose;

        /// <summary>
        /// Called before a popup browser window will be created. Mail links are opened externally,
        /// all other requests are passed to 'BeforePopup'. Called on the IO thread.
        /// </summary>
        public bool OnBeforePopup(IWebBrowser browserControl, IBrowser browser, IFrame frame,
            string targetUrl, string targetFrameName, WindowOpenDisposition targetDisposition, bool userGesture,
            IPopupFeatures popupFeatures, IWindowInfo windowInfo, IBrowserSettings browserSettings,
            ref bool noJavascriptAccess, out IWebBrowser newBrowser)
        {
            Settings.WriteAdvancedVerboseTrace("\nOnBeforePopup: targetUrl = " + targetUrl + "\ntargetFrameName = " + targetFrameName
                + "\ntargetDisposition = " + targetDisposition + "\nuserGesture = " + userGesture + "\npopupFeatures = " + GetPopFeaturesTrace(popupFeatures)
                + "\nwindowInfo = " + GetWindowInfoTrace(windowInfo), 0);
            // Only tab dispositions count as user driven; NewWindow and NewPopup requests are
            // passed as false.
            bool requestIsUserDriven = targetDisposition == WindowOpenDisposition.NewForegroundTab || targetDisposition == WindowOpenDisposition.NewBackgroundTab;
            // no new browser instance is created here:
            // if cancel is false, we get an OnLoadError event and BeforeClose event afterwards
            // if cancel is true, we just don't get any event
            newBrowser = null;
            // A case-sensitive prefix check, so "MAILTO:" links go through the popup path instead.
            if (targetUrl.StartsWith("mailto:"))
            {
                SystemUtil.StartProcessWithoutExceptions(targetUrl);
                // True cancels the popup, so the browser creates no window for the mail link.
                return true;
            }

            // Runs before the callback, so the new browser starts with adjusted security settings.
            if (!SecuritySettings.Instance.CheckCurrentBrowserSettingsIfOk(browserSettings, targetUrl))
            {
                // We set a new one
                SecuritySettings.Instance.ChangeBrowserSettings(browserSettings, targetUrl);
            }

            if (BeforePopup != null)
            {
                // The delegate's result decides cancellation; a null NewBrowser with Cancel false
                // lets the browser open its own default popup.
                BeforePopupResult result = BeforePopup(targetUrl, targetFrameName, windowInfo, requestIsUserDriven);
                // Only if it is not cancelled AND newBrowser was returned
                if ((result.NewBrowser != null) && (!result.Cancel))
                {
                    // Host the popup in the control of the returned browser.
                    ChromiumWebBrowser oldBrowser = (ChromiumWebBrowser)browserControl;
                    // Any other result type yields null here, and the popup then falls back to
                    // default creation.
                    ChromiumBrowserCtrl absBrowser = result.NewBrowser as ChromiumBrowserCtrl;
                    ChromiumWebBrowser newChromiumWebBrowser = absBrowser?.Control as ChromiumWebBrowser;
                    if (!(newChromiumWebBrowser is null))
                    {
                        // Invoke marshals to the control's UI thread, because reading Handle and
                        // ClientRectangle from the IO thread is not permitted.
                        oldBrowser.Invoke(new Action(() =>
                        {
                            Rectangle size = newChromiumWebBrowser.ClientRectangle;
                            // SetAsChild takes left, top, right and bottom edges, not width and
                            // height; a 800x600 client area gives 0,0,800,600.
                            windowInfo.SetAsChild(newChromiumWebBrowser.Handle, size.Left, size.Top, size.Right, size.Bottom);
                        }));

                        // Set the return value to contain the new browser 
                        newBrowser = newChromiumWebBrowser;
                    }
                }

                // A returned browser with Cancel true is ignored, and the popup is cancelled.
                return result.Cancel;
            }

            return false;
        }

        /// <summary>
        /// Called after a new browser instance has been created.
        /// !!! WARNING !!! No implementation here as the execution time varies depending on OS
        /// @see http://magpcss.org/ceforum/viewtopic.php?f=6&t=14766
        /// @see http://magpcss.org/ceforum/viewtopic.php?f=6&t=14402
        /// @see http://magpcss.org/ceforum/viewtopic.php?f=6&t=11175#p57540
        /// @see http://magpcss.org/ceforum/viewtopic.php?f=6&t=11540#p58658
        /// @see http://magpcss.org/ceforum/viewtopic.php?f=6&t=11540#p58693
        /// </summary>
        public void OnAfterCreated(IWebBrowser browserControl, IBrowser browser)
        {
        }

        /// <summary>
        /// Called when a browser has recieved a request to close. Allow the window factory to cancel the close
        /// </summary>
        public bool DoClose(IWebBrowser browserControl, IBrowser browser)
        {
            // Returning false without asking CanClose lets the close go ahead when the browser is
            // already gone.
            if (browser == null || browser.IsDisposed)
            {
                return false;
            }

            // CanClose is invoked without a null check, so it must be assigned before a close can
            // happen.
            return CanClose(browser);
        }

        /// <summary>
        /// Called when an browser has been closed AND given the opportunity to release it's resources and clean up.
        /// !!! WARNING !!! Don't assume that the browser still exists after this method.
        /// </summary>
        public void OnBeforeClose(IWebBrowser browserControl, IBrowser browser)
        {
            // Called without a null check; BeforeClose must be assigned, and the browser may not
            // be used after this returns.
            BeforeClose(browser);
        }
        #endregion

        #region Helper

        private string GetPopFeaturesTrace(IPopupFeatures popupFeatures)
        {
            // Returns an empty string for null so the trace line can still be built.
            string traceText = "";
            if (popupFeatures != null)
            {
                traceText += "X=" + popupFeatures.X + "; ";
                traceText += "XSet=" + popupFeatures.XSet + "; ";
                traceText += "Y=" + popupFeatures.Y + "; ";
                traceText += "YSet=" + popupFeatures.YSet + "; ";
                traceText += "Width=" + popupFeatures.Width + "; ";
                traceText += "WidthSet=" + popupFeatures.WidthSet + "; ";
                traceText += "Height=" + popupFeatures.Height + "; ";
                traceText += "HeightSet=" + popupFeatures.HeightSet + "; ";
                traceText += "MenuBarVisible=" + popupFeatures.MenuBarVisible + "; ";
                traceText += "StatusBarVisible=" + popupFeatures.StatusBarVisible + "; ";
                traceText += "ToolBarVisible=" + popupFeatures.ToolBarVisible + "; ";
                traceText += "ScrollbarsVisible=" + popupFeatures.ScrollbarsVisible + "; ";
            }

            return traceText;
        }

        private string GetWindowInfoTrace(IWindowInfo windowInfo)
        {
            string traceText = "";
            if (windowInfo != null)
            {
                traceText += "X=" + windowInfo.X + "; ";
                traceText += "Y=" + windowInfo.Y + "; ";
                traceText += "Width=" + windowInfo.Width + "; ";
                traceText += "Height=" + windowInfo.Height + "; ";
                traceText += "Style=" + windowInfo.Style + "; ";
                traceText += "ExStyle=" + windowInfo.ExStyle + "; ";
                traceText += "WindowlessRenderingEnabled=" + windowInfo.WindowlessRenderingEnabled + "; ";
                traceText += "ParentWindowHandle=" + windowInfo.ParentWindowHandle + "; ";
            }
            return traceText;
        }
        #endregion
    }

    /// <summary>
    /// Class to represent the result of the OnBeforePopup Event
    /// </summary>
    public class BeforePopupResult
    {
        /// <summary>
        /// Contstructor.
        /// </summary>
        /// <param name="newBrowser">The new browser to be shown (ChromiumBrowserCtrl).</param>
        /// <param name="cancel">If true the popup processing shall be cancelled.</param>
        public BeforePopupResult(object newBrowser, bool cancel)
        {
            NewBrowser = newBrowser;
            Cancel = cancel;
        }

        /// <summary>
        /// The new browser to be shown
        /// </summary>
        public object NewBrowser;

        /// <summary>
        /// If true the popup process shall be cancelled
        /// </summary>
        public bool Cancel;
    }
}
