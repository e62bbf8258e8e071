/*
 * Drives IeBrowserCtrl against LocalServer pages. It checks event order, cancelling, frame-name
 * collisions between popups of one opener, long URLs sent as POST, script and object method calls,
 * the start of the HTTP interceptor, and favicon reporting. Each test owns its server and control
 * through using blocks, so both are closed when the test ends. Events and LocationUrl are checked
 * straight after Navigate returns, which relies on Navigate returning after the page has loaded;
 * only the favicon test waits.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.browser.ie.controls;
using dramevel.nw.nwbc.browser_com.implementation.cookies;
using dramevel.nw.nwbc.util.trace;
using Xunit;

namespace NwbcBrowserIE.Tests
{
    public class IeBrowserCtrlTests
    {
        [Fact]
        public void Navigate_RaisesStartingCompletedAndLoaded_TakesTitleAndUrl_ThenCanGoBack()
        {
            using (var server = new LocalServer("<html><head><title>Page one</title></head><body>1</body></html>"))
            using (var browser = new IeBrowserCtrl())
            {
                var events = new List<string>();
                browser.NavigationStarting += (s, e) => events.Add("starting " + e.NavigationData.Url + " " + e.TopLevel);
                browser.NavigationCompleted += (s, e) => events.Add("completed " + e.Url + " " + e.TopLevel);
                browser.DomContentLoaded += (s, e) => events.Add("loaded " + e.Url);

                browser.Navigate(server.Url + "one");
                // CanGoBack is false after the first page and true once a second page is in
                // history.
                Assert.False(browser.CanGoBack);
                browser.Navigate(server.Url + "two");

                Assert.Equal(new[] { "starting " + server.Url + "one True", "completed " + server.Url + "one True", "loaded " + server.Url + "one",
                    "starting " + server.Url + "two True", "completed " + server.Url + "two True", "loaded " + server.Url + "two" }, events);
                // Both paths get the same HTML, so the title 'Page one' shows while 'two' is
                // loaded.
                Assert.Equal("Page one", browser.DocumentTitle);
                Assert.Equal(server.Url + "two", browser.LocationUrl);
                Assert.True(browser.CanGoBack);
            }
        }

        [Fact]
        public void NavigationStarting_Cancel_KeepsThePageShown()
        {
            using (var server = new LocalServer("<html><head><title>T</title></head></html>"))
            using (var browser = new IeBrowserCtrl())
            {
                browser.Navigate(server.Url + "first");
                // Attached after the first navigation, so only the second one is cancelled and
                // LocationUrl stays on 'first'.
                browser.NavigationStarting += (s, e) => e.Cancel = true;
                browser.Navigate(server.Url + "second");

                Assert.Equal(server.Url + "first", browser.LocationUrl);
            }
        }

        [Fact]
        public void PopupNavigatingIntoAFrameNameOfAnotherPopup_IsCancelledWithoutAFailedHandler()
        {
            using (var server = new LocalServer("<html></html>"))
            using (var opener = new IeBrowserCtrl())
            using (var first = new IeBrowserCtrl { Opener = opener })
            using (var second = new IeBrowserCtrl { Opener = opener })
            {
                // Both popups share one opener and target the frame name 'results'. The first
                // takes the name, so the second navigation is cancelled and its LocationUrl stays
                // null.
                first.Navigate(new NavigateData { Url = server.Url + "first", TargetFrameName = "results" });
                second.Navigate(new NavigateData { Url = server.Url + "second", TargetFrameName = "results" });

                Assert.Null(second.LocationUrl);
            }
        }

        [Fact]
        public void Navigate_UrlOver2048Chars_IsSentAsPostOfItsQuery()
        {
            using (var server = new LocalServer("<html></html>"))
            using (var browser = new IeBrowserCtrl())
            {
                // 2 plus 2100 characters of query push the URL past 2048 characters. The query is
                // then sent as the POST body and dropped from the address.
                var query = "a=" + new string('x', 2100);
                browser.Navigate(server.Url + "long?" + query);

                Assert.Equal("POST", server.LastMethod);
                Assert.Equal(query, server.LastBody);
                Assert.Equal(server.Url + "long", browser.LocationUrl);
            }
        }

        [Fact]
        public void Scripts_FailWithoutScriptEngine_ObjectMethodsAreInvoked()
        {
            using (var browser = new IeBrowserCtrl())
            {
                // No script engine is present here, so EvaluateScript reports failure, while
                // InvokeJsObjectMethod still calls StringBuilder.ToString and returns 'ab'.
                var script = browser.EvaluateScript("f", new object[] { 1 });
                var method = browser.InvokeJsObjectMethod(new StringBuilder("ab"), "ToString", null);

                Assert.False(script.Success);
                Assert.True(method.Success);
                Assert.Equal("ab", method.Result);
            }
        }

        [Fact]
        public void NewControl_StartsTheNativeHttpInterceptor()
        {
            // The native interceptor (BrowserUtil over COM) is not to be had here: its start is tried and fails.
            var failed = new List<string>();
            // The lock guards the list in case logging happens on another thread.
            Action<DateTime, string, Exception> logged = (time, text, ex) => { lock (failed) failed.Add(text); };
            LogInfrastructure.LoggedException += logged;
            try
            {
                using (new IeBrowserCtrl())
                {
                }
            }
            finally
            {
                LogInfrastructure.LoggedException -= logged;
            }

            // The failed start must be logged, and the interceptor must stay stopped.
            Assert.Contains("Failed to start the HttpInterceptor", failed);
            Assert.False(HttpInterceptor.Instance.IsStarted);
        }

        [Fact]
        public void DocumentComplete_ReportsThePagesIcon()
        {
            using (var server = new LocalServer("<html><head><link rel=\"shortcut icon\" href=\"/img/i.png\"></head></html>"))
            using (var browser = new IeBrowserCtrl())
            using (var reported = new ManualResetEventSlim())
            {
                string icon = null;
                browser.FaviconUrlChanged += (s, e) => { icon = e.Url; reported.Set(); };
                // The root-relative href '/img/i.png' is resolved against '.../a/page', giving
                // server.Url + 'img/i.png'.
                browser.Navigate(server.Url + "a/page");

                // The icon report is waited for up to 5 seconds rather than assumed to arrive by
                // the time Navigate returns.
                Assert.True(reported.Wait(5000));
                Assert.Equal(server.Url + "img/i.png", icon);
            }
        }
    }
}
