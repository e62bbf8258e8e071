/*
 * Calls the native callback methods of HttpInterceptor and EmptyWindowExternal directly. The tests
 * check that these raise managed events and hand what the handlers set back through ref parameters
 * or return values, and that set-cookie headers reach the CookieHandler store.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.util.cookiestore;
using dramevel.nw.nwbc.browser_com.implementation.cookies;
using Xunit;

namespace NwbcBrowser.Tests
{
    public class HttpInterceptorTests
    {
        [Fact]
        public void NativeCallbacks_RaiseEvents_AndTakeBackCancelAndMode()
        {
            var interceptor = HttpInterceptor.Instance;
            string requested = null;
            interceptor.HttpInterceptorRequest += (s, e) => { requested = e.Url + "|" + e.Headers; e.Cancel = true; };
            interceptor.HttpInterceptorEmulationModeMissing += (s, e) => e.EmulationMode = "IE=11";

            var cancel = false;
            // The handler's Cancel = true comes back through the ref flag, which starts as false.
            interceptor.OnRequest("http://127.0.0.1/a", "X-A: 1", ref cancel);
            var mode = "none";
            interceptor.OnEmulationModeMissing("http://127.0.0.1/a", ref mode);

            Assert.Equal("http://127.0.0.1/a|X-A: 1", requested);
            Assert.True(cancel);
            Assert.Equal("IE=11", mode);
        }

        [Fact]
        public void CookiesSet_GoIntoTheStore_OnceTheCookieHandlerIntercepts()
        {
            var url = "http://127.0.0.1/app/page";
            // This cookie arrives before StartHttpInterception and is absent from the result; the
            // later header carries two cookies separated by a newline.
            HttpInterceptor.Instance.OnCookiesSet(url, "early=1; Path=/");
            CookieHandler.Instance.StartHttpInterception();
            HttpInterceptor.Instance.OnCookiesSet(url, "a=1; Path=/\nb=2; Path=/");

            // Only a=1 is passed as already present, so of the stored a and b, only b is reported
            // as missing.
            var missing = CookieHandler.Instance.GetMissingOrChangedCookiesForUrl(new Uri(url), new List<Cookie> { new Cookie("a", "1") });

            Assert.Equal(new[] { "b=2" }, missing.Select(c => c.Name + "=" + c.Value));
        }

        [Fact]
        public void EmptyWindowExternal_ScriptReady_ReturnsTheScriptAListenerHandsBack()
        {
            var external = new EmptyWindowExternal();
            external.ScriptObjectAvailable += (s, e) => e.ScriptToExecuteInScope = "window.Id='" + e.Url + "';";

            Assert.Equal("window.Id='http://127.0.0.1/';", external.scriptReady("http://127.0.0.1/", true, "11"));
        }
    }
}
