/*
 * Drives a ChromiumBrowserCtrl hosted on a separate WinForms UI thread against HTML files written
 * to a per-test temporary folder. It checks navigation events, find-in-page counts, zoom,
 * downloads, cancelled navigations, popup cleanup, the locally served window-external script and
 * certificate-error handling. The constructor creates the folder, points the global download-path
 * setting at it, builds the control on the UI thread and shows it, and Dispose undoes these steps
 * in reverse. Calls into the control go through _ui.Run because the control belongs to the UI
 * thread. The test thread blocks on reset events bounded by the shared Wait timeout.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using CefSharp;
using CefSharp.WinForms;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.browser.chromium;
using dramevel.nw.nwbc.browser.chromium.util;
using dramevel.nw.nwbc.browser.search;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.util;
using Xunit;

namespace NwbcBrowserChromium.Tests
{
    /// <summary>The Chromium control in a window, over the CefSharp stand-in, showing pages of a temporary folder.</summary>
    public class ChromiumBrowserCtrlTests : IDisposable
    {
        /// <summary>
        /// One timeout for every wait in this class: a load, find report or download that does not
        /// arrive within 20 seconds fails its assertion instead of hanging the run.
        /// </summary>
        private static readonly TimeSpan Wait = TimeSpan.FromSeconds(20);
        /// <summary>
        /// The GUID gives each test instance its own folder, so pages, downloads and the '(1)
        /// data.zip' renaming never meet files from another test.
        /// </summary>
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "nwbc-chromium-" + Guid.NewGuid().ToString("N"));
        private readonly UiThread _ui = new UiThread();
        private readonly ChromiumBrowserCtrl _browser;

        public ChromiumBrowserCtrlTests()
        {
            Directory.CreateDirectory(_dir);
            // Set before the control is built, so the control's downloads land in _dir; the
            // setting is on the shared configuration instance.
            NwbcConfiguration.Instance.SetSinglePropertyValue(CfgEnums.NWBC_CHROMIUM_DOWNLOAD_PATH, _dir);
            // Created on the UI thread so its window handle and message processing belong to that
            // thread.
            _browser = _ui.Run(() => new ChromiumBrowserCtrl());
            // Docking the control into the shown form creates its native window before any test
            // navigates.
            _ui.Show((Control)_browser.Control);
        }

        public void Dispose()
        {
            // The control is disposed on its own thread before that thread's form is closed, and
            // the folder is deleted last, after the browser is gone.
            _ui.Run(() => _browser.Dispose());
            _ui.Dispose();
            Directory.Delete(_dir, true);
        }

        /// <summary>
        /// Writes the page into the temp folder and returns its file URL in AbsoluteUri form, the
        /// same form that LocationUrl and NavigationStarting are compared against.
        /// </summary>
        private string Page(string name, string content)
        {
            string path = Path.Combine(_dir, name);
            File.WriteAllText(path, content);
            return new Uri(path).AbsoluteUri;
        }

        /// <summary>Navigates and waits for the main frame's NavigationCompleted.</summary>
        private void Load(string url)
        {
            var done = new ManualResetEventSlim();
            EventHandler<IWebResourceEventArgs> completed = (sender, e) =>
            {
                // Only a top-level completion counts; a completion with TopLevel false leaves the
                // event unset.
                if (e.TopLevel)
                {
                    done.Set();
                }
            };
            // Attached before Navigate so a completion raised at once is not missed, and removed
            // after the wait so later loads don't set this event.
            _browser.NavigationCompleted += completed;
            _ui.Run(() => _browser.Navigate(url));
            Assert.True(done.Wait(Wait), "page not loaded: " + url);
            _browser.NavigationCompleted -= completed;
        }

        /// <summary>
        /// Called from the test thread, so the blocking .Result does not hold up the UI thread's
        /// message loop.
        /// </summary>
        private string DocumentText() => _browser.GetDocumentTextAsync().Result;

        [Fact]
        public void NavigateShowsThePageAndReportsItsTitleAndAddress()
        {
            string url = Page("a.html", "<html><head><title>First page</title></head><body>Hello there</body></html>");
            var started = new List<string>();
            _browser.NavigationStarting += (sender, e) => started.Add(e.NavigationData.Url);

            Load(url);

            Assert.Contains(url, started);
            Assert.Equal("Hello there", DocumentText());
            Assert.Equal(url, _browser.LocationUrl);
            // The title is polled on the UI thread until it reads 'First page' or Wait runs out,
            // since it need not be set at the moment the load completes.
            Assert.True(SpinWait.SpinUntil(() => _ui.Run(() => _browser.DocumentTitle) == "First page", Wait));
        }

        [Fact]
        public void FindCountsTheMatchesOfThePageHonouringCase()
        {
            Load(Page("find.html", "<html><body>Apple apple pear apple</body></html>"));
            var counts = new List<int>();
            var reported = new AutoResetEvent(false);
            _browser.MatchCountChanged += (sender, e) =>
            {
                counts.Add(e.MatchCount);
                reported.Set();
            };

            // Without options the search ignores case, so 'Apple apple pear apple' gives 3. The
            // AutoResetEvent re-arms after each WaitOne, so each Find waits for its own report.
            _ui.Run(() => _browser.Find("apple", new List<MatchOptions>(), true, false));
            Assert.True(reported.WaitOne(Wait));
            // With CaseSensitive only the first 'Apple' matches, so the second count is 1.
            _ui.Run(() => _browser.Find("Apple", new List<MatchOptions> { MatchOptions.CaseSensitive }, true, false));
            Assert.True(reported.WaitOne(Wait));

            Assert.Equal(new[] { 3, 1 }, counts);
        }

        [Fact]
        public void OpticalZoomIsTheEnginesZoomLevelInPercent()
        {
            // Set on the UI thread and read from the test thread; 144 must come back unchanged, so
            // the percent value survives the conversion to the engine's zoom level and back.
            _ui.Run(() => _browser.OpticalZoom = 144);
            Assert.Equal(144, _browser.OpticalZoom);
            _ui.Run(() => _browser.OpticalZoom = 100);
            Assert.Equal(100, _browser.OpticalZoom);
        }

        [Fact]
        public void DownloadGoesToTheDownloadFolderUnderAFreeNameAndIsReported()
        {
            // The download source is this existing data.zip itself, so the saved copy must take
            // the next free name, '(1) data.zip', holding the source's 'old' content.
            File.WriteAllText(Path.Combine(_dir, "data.zip"), "old");
            string url = new Uri(Path.Combine(_dir, "data.zip")).AbsoluteUri;
            var before = new List<string>();
            var complete = new ManualResetEventSlim();
            // Records the suggested name as the event sees it, which must already be the free name
            // that was chosen.
            _browser.BeforeDownloadStarted += (sender, e) => before.Add(e.DownloadItem.SuggestedFileName);
            _browser.DownloadItemUpdated += (sender, e) =>
            {
                if (e.DownloadItem.IsComplete)
                {
                    complete.Set();
                }
            };

            _ui.Run(() => _browser.Navigate(url));

            Assert.True(complete.Wait(Wait));
            Assert.Equal(new[] { "(1) data.zip" }, before);
            Assert.Equal("old", File.ReadAllText(Path.Combine(_dir, "(1) data.zip")));
        }

        [Fact]
        public void NavigationCancelledWithAMessageShowsTheMessageAndResourcesCanBeBlocked()
        {
            string url = Page("blocked.html", "<html><body>secret <img src=\"pic.png\"></body></html>");
            var resources = new List<string>();
            _browser.NavigationStarting += (sender, e) =>
            {
                if (e.NavigationData.Url == url)
                {
                    // Cancelling with an AbortMessage makes the control show that message as the
                    // document in place of the page, so 'secret' must not appear in its text.
                    e.Cancel = true;
                    e.AbortMessage = "Blocked by the administrator";
                }
            };
            _browser.ResourceDownloadStarting += (sender, e) => resources.Add(e.Url);

            // Load must still return: the cancelled navigation is expected to complete at top
            // level with the message shown.
            Load(url);
            Assert.Equal("Blocked by the administrator", DocumentText());

            Load(Page("open.html", "<html><body>open <img src=\"pic.png\"></body></html>"));
            // The image of the second, uncancelled page must pass through ResourceDownloadStarting
            // with its absolute file URL resolved against the page.
            Assert.Contains(new Uri(Path.Combine(_dir, "pic.png")).AbsoluteUri, resources);
        }

        [Fact]
        public void OpenerClosedWhilePopupIsOpenIsDisposedWhenThePopupCloses()
        {
            // Arbitrary ids registered in the PopupHandler singleton, making _browser the opener
            // 900001 of popup 900002.
            const int opener = 900001, popup = 900002;
            PopupHandler.Instance.AddPopup(opener, _browser, popup);
            // The opener is marked for disposing while its popup is still open, so its disposal
            // waits for CleanUp of the popup.
            PopupHandler.Instance.MarkOwnerForDisposing(opener);

            // Runs on the UI thread because cleaning up the popup disposes the opener's control,
            // which belongs to that thread.
            _ui.Run(() => PopupHandler.Instance.CleanUp(popup));

            Assert.Null(PopupHandler.Instance.GetPopupOwner(opener));
            Assert.True(((Control)_browser.Control).IsDisposed);
        }

        [Fact]
        public void WindowExternalScriptIsServedLocallyWithTheSessionId()
        {
            string sid = ConvertUtils.Base64Encode("Session7\"");
            // The control is expected to answer this script URL itself, so nothing needs to listen
            // at this address. The sid and type values travel Base64-encoded and then URL-escaped.
            Load("http://127.0.0.1:9/app/sapbc-external.js?sid=" + Uri.EscapeDataString(sid) + "&type=" + Uri.EscapeDataString(ConvertUtils.Base64Encode("FIORI")));

            string script = DocumentText();
            Assert.Contains("this.sessionId = \"Session7\\u0022\";", script);
            Assert.Contains("this.frameType = \"FIORI\";", script);
            // The trailing sourceURL comment gives the script a name in the developer tools.
            Assert.EndsWith("//# sourceURL=sapbc-external.js", script);
        }

        /// <summary>
        /// Captures which answer the certificate handler gives. The same object also serves as the
        /// SSL info and reports an invalid authority.
        /// </summary>
        private class RequestCallback : IRequestCallback, ISslInfo
        {
            public string Answer;
            public CertStatus CertStatus => CertStatus.AuthorityInvalid;
            public void Continue(bool allow) => Answer = "Continue " + allow;
            public void Cancel() => Answer = "Cancel";
            public void Dispose() { }
        }

        [Fact]
        public void CertificateErrorInCancelNavigationModeCancelsTheRequestWithoutAskingTheHost()
        {
            // The previous mode is kept and restored in finally, since this setting sits on the
            // shared configuration instance.
            object mode = NwbcConfiguration.Instance.GetSinglePropertyValue(CfgEnums.NWBC_CHROMIUM_SECURITY_ON_CERTIFICATE_ERROR);
            NwbcConfiguration.Instance.SetSinglePropertyValue(CfgEnums.NWBC_CHROMIUM_SECURITY_ON_CERTIFICATE_ERROR, CertificateErrorMode.CancelNavigation);
            try
            {
                bool asked = false;
                _browser.CertificateIssue += (sender, e) => asked = true;
                var callback = new RequestCallback();

                ((ChromiumWebBrowser)_browser.Control).RequestHandler.OnCertificateError(null, null, CefErrorCode.CertAuthorityInvalid, "https://127.0.0.1/", callback, callback);

                // In CancelNavigation mode the handler cancels the request itself, and
                // CertificateIssue is not raised.
                Assert.Equal("Cancel", callback.Answer);
                Assert.False(asked);
            }
            finally
            {
                NwbcConfiguration.Instance.SetSinglePropertyValue(CfgEnums.NWBC_CHROMIUM_SECURITY_ON_CERTIFICATE_ERROR, mode);
            }
        }
    }
}
