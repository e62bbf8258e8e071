using System;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.browser.events;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using System.Windows;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using System.ComponentModel;

namespace dramevel.nw.nwbc.core.implementation.canvas.browser
{
    /// <summary>
    /// OpenWindowInterceptor
    /// 
    /// Navigation logic   
    /// - When a <code>BeforeNavigate2</code> (IE) event occurs with a connection url and URL, we evtl. create session data, 
    /// but will NOT navigate yet.
    /// - When a <code>DocumentCompleted</code> (IE) event occurs with a URL, we complete the navigation activity.
    /// </summary>
    internal class OpenWindowInterceptor : IOpenInterceptor
    {
        private const string DSM_TRACE_TOKEN = "\r\n===== DSM ===== ";
        private const string HTTP_URL_PREFIX = "http://";
        private const string HTTPS_URL_PREFIX = "https://";
        private const string DMS_TARGET_PREFIX = "dmstargetwindowdsmsender";
        private const string ABORT_COMMAND = "USR_ABORT";

        private CanvasWindow _hostingForm;
        private bool _closed;
        private SapBrowser _ie;
        private string _dsmStartUrl;
        private string _description;
        private SapBrowserCanvas _browserCanvas;

        private SapBrowser.BeforeNavigate2Registrar _beforeNavigate2Registrar;
        private SapBrowser.DocumentCompleteRegistrar _documentCompleteRegistrar;
        private SapBrowser.NavigateErrorRegistrar _navigateErrorRegistrar;
        private SapBrowser.FileDownloadRegistrar _fileDownloadRegistrar;
        private int _nRequest;
        private bool _isFileDownload;
        private bool _isInitialFileDownloadEvent;
        private bool _completed;
        private bool _alreadyDisposed;

        /// <summary>
        /// Ctor
        /// </summary>
        /// <param name="hostingForm">Hosting window of browser control.</param>
        /// <param name="ie">Browsercontrol that will navigate.</param>
        public OpenWindowInterceptor(CanvasWindow hostingForm, SapBrowser ie, SapBrowserCanvas browserCanvas)
        {
            _hostingForm = hostingForm;
            _ie = ie;
            // Unlike the tab interceptor, ie must not be null here, because it is dereferenced
            // without a check.
            _ie.IsInterceptorWnd = true;
            // Tracks a close started by the user or the system so the timer and Dispose do not
            // close the form a second time; Dispose removes this handler.
            _hostingForm.Closing += OnHostingFormClosing;
            _browserCanvas = browserCanvas; 
        }

        private void OnHostingFormClosing(object sender, CancelEventArgs e)
        {
            _closed = true;
        }

        /// <summary>
        /// Subscribe to events.
        /// </summary>
        internal void Subscribe()
        {
            _beforeNavigate2Registrar = new SapBrowser.BeforeNavigate2Registrar(_ie, IeBeforeNavigate2);
            _documentCompleteRegistrar = new SapBrowser.DocumentCompleteRegistrar(_ie, IeDocumentComplete);
            _navigateErrorRegistrar = new SapBrowser.NavigateErrorRegistrar(_ie, IeNavigateError);
            _fileDownloadRegistrar = new SapBrowser.FileDownloadRegistrar(_ie, IeFileDownload);
        }

        /// <summary>
        /// Unsubscribe from events.
        /// </summary>
        private void Unsubscribe()
        {
            _beforeNavigate2Registrar.Dispose();
            _documentCompleteRegistrar.Dispose();
            _navigateErrorRegistrar.Dispose();
            _fileDownloadRegistrar.Dispose();
        }

        /// <summary>
        /// Process navigation error, e.g. "webpage not available".
        /// </summary>
        private void IeNavigateError(SapBrowser sender, navigateErrorEventArgs e)
        {
            using (new Footprint(null, "Error=", e.StatusCode, DSM_TRACE_TOKEN))
            {
                // Dropped without completing, so _completed stays unchanged.
                if ((int)e.StatusCode == 200)
                {
                    // When e.g. typing "abc" into address bar, IE redirects to "mysapsearch",
                    // which then raises an unrecoverable NavigateError with StatusCode=200 (Success)
                    // see http://forums.asp.net/t/708417.aspx
                    Log.Debug("Ignoring unexpected: NavigateError with Status 200: " + e.Url);
                    return;
                }
                CompleteOrError(e.Url as string);
            }
        }

        ///<summary>
        /// IE file download event.
        ///</summary>
        private void IeFileDownload(SapBrowser sender, fileDownloadEventArgs e)
        {
            using (new Footprint(null, "IsNormalDocument=", e.ActiveDocument))
            {
                _nRequest++;

                // Overwritten on every event, so it reflects only the most recent download event.
                _isFileDownload = !e.ActiveDocument;

                // Latched once and never reset: only a download as the very first event marks this
                // window as existing just for the download.
                if (_nRequest == 1 && _isFileDownload)
                {
                    _isInitialFileDownloadEvent = true;
                }
                
                if (_isFileDownload && _isInitialFileDownloadEvent &&
                    // close hidden window only during a file download
                    _hostingForm.Visibility != Visibility.Visible)
                {
                    _hostingForm.PhysicallyCloseWindow();
                };
            }
        }


        /// <summary>
        /// Collect interesting data of navigation events.
        /// </summary>
        private void IeBeforeNavigate2(SapBrowser sender, beforeNavigate2EventArgs e)
        {
            using (new Footprint(null, DSM_TRACE_TOKEN, e.Url))
            {
                var url = e.Url as string;
                if (url != null && (url.ToLower().StartsWith(HTTP_URL_PREFIX)
                        || url.ToLower().StartsWith(HTTPS_URL_PREFIX)))
                {
                    // OK, here's the navigation target.
                    var isAbortCommand = url.IndexOf(ABORT_COMMAND) >= 0;

                    var targetFramme = e.TargetFrameName as string;
                    var isDmsTarget = targetFramme != null &&
                        targetFramme.ToLower().StartsWith(DMS_TARGET_PREFIX);
                    if (isDmsTarget || isAbortCommand)
                    {
                        using (new Footprint("DSM begins...", DSM_TRACE_TOKEN))
                        {
                            _dsmStartUrl = url;
                            Log.Verbose("::--:: Register closing window after DSM: ", _hostingForm != null ?
                                CoreUiUtil.DescribeWindow(_hostingForm._hwndSource) : _description);
                            // Workaround for 340534 - if JAVA backend doesn't call explicitly javascript::self.close()
                            // we have to close window from client side based on time as JAVA backend doesn't provide any notification
                            // Therefore we have to start timer here and close window in case we don't receive event about window closing from JAVA backend.
                            UI.Thread.BeginRun(new Task((TaskState _, object[] __) => CloseWindowAfterDsm()), 
                                15000, "Forcing DSM terminator window to close after 15 sec");
                        }
                    }
                }
            }
        }

        private void CloseWindowAfterDsm()
        {
            try
            { 
                if (!_closed)
                {
                    Log.Verbose("::--:: Closing window after DSM: ", _hostingForm != null ? 
                        CoreUiUtil.DescribeWindow(_hostingForm._hwndSource) : _description);
                    // Dispose already closes the form when _closed is false, so the close below
                    // only runs if _hostingForm is still set, which is never after Dispose.
                    Dispose();
                    _closed = true;
                    if (_hostingForm != null)
                    {
                        _hostingForm.PhysicallyCloseWindow();
                    }
                }
                else
                {
                    Log.Verbose("::--:: Already closed: window after DSM ", _hostingForm != null ?
                        CoreUiUtil.DescribeWindow(_hostingForm._hwndSource) : _description);
                }
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Forced close of DSM terminattor window failed");
            }
        }

        ///<summary>
        /// IE document complete.
        ///</summary>
        private void IeDocumentComplete(SapBrowser sender, documentCompleteEventArgs e)
        {
            using (new Footprint(null, DSM_TRACE_TOKEN))
            {
                CompleteOrError(e.Url as string);
            }
        }

        /// <summary>
        /// If all required info for navigation is present, finally navigate and inform application.
        /// </summary>
        private void CompleteOrError(string url)
        {
            using (new Footprint(null, DSM_TRACE_TOKEN))
            {

                // The terminator URL has finished loading, so the window is disposed early, before
                // the timer fires.
                if (url != null && _dsmStartUrl != null && url.ToLower() == _dsmStartUrl.ToLower())
                {
                    // DSM is complete  ...
                    using (new Footprint("DSM complete, closing window...", DSM_TRACE_TOKEN))
                    {
                        Log.Verbose("::--:: Closing used AppWindow after DSM finished: ", CoreUiUtil.DescribeWindow(_hostingForm._hwndSource));
                        Dispose();
                    }
                }
                else 
	                if (_isFileDownload && _isInitialFileDownloadEvent)
	                {
		                using (new Footprint("Closing hidden AppWindow due to file download"))
		                {
			                _hostingForm.PhysicallyCloseWindow();
		                }
	                }
	                else
	                {
		                // Only the first completion is recorded; later ones return early.
		                if (_completed) return;

		                _completed = true;
	                }
            }
        }

        /// <summary>
        /// Dispose of the navigator, consolidate with closing of browser control's hosting form.
        /// </summary>
        public void Dispose()
        {
            using (new Footprint())
            {
                // we need _alreadyDisposed because Unsubscribe we need to be called only once, and
                // _closed is just to let us close _hostingForm only once
                if (_alreadyDisposed)
                {
                    Log.Verbose("Already Disposed");
                    return;
                }
                _alreadyDisposed = true;
                Unsubscribe();
                // The handler is removed before the form is closed, so the close does not raise
                // OnHostingFormClosing back into this disposed instance.
                _hostingForm.Closing -= OnHostingFormClosing;
                // The description is captured while the form still exists so that later DSM timer
                // logs can still name the window.
                _description = CoreUiUtil.DescribeWindow(_hostingForm._hwndSource);
                if (!_closed)
                {
                    _hostingForm.PhysicallyCloseWindow();
                    _closed = true;
                }
                _hostingForm = null;
                
                _browserCanvas.DisposeControl();
                _browserCanvas = null;

                _ie = null;
            }

        }

        /// <summary>
        /// Intentionally empty for windows: disposal is driven by the form closing, DSM completion
        /// and the timer.
        /// </summary>
        public void MarkForDisposing()
        {
        }
    }
}
