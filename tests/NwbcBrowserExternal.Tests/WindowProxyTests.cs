/*
 * Checks that script-level calls on an ExternalWebBrowserCtrl.WindowProxy are forwarded to its
 * IWindowStub together with the proxy's window name, and that the proxy's location reflects the
 * last URL set. Stub records each forwarded call as one text line, so the order and arguments of
 * all calls are compared in one assertion.
 */
using System.Collections.Generic;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.browser.external;
using Xunit;

namespace NwbcBrowserExternal.Tests
{
    public class WindowProxyTests
    {
        [Fact]
        public void ScriptCallsOnAnotherWindow_GoToItsStub_RelativeUrlsResolveAgainstTheOpener()
        {
            var stub = new Stub();
            var proxy = new ExternalWebBrowserCtrl.WindowProxy("child", stub, "http://127.0.0.1/app/start");

            // The relative href resolves against the opener URL, replacing its last segment
            // 'start'. Setting href passes noHistory false, while replace passes true.
            proxy.location.href = "next?x=1";
            proxy.location.replace("http://127.0.0.1:8080/other");
            proxy.postMessageInternal("{}", "*", "http://127.0.0.1", "RootWindow1");
            proxy.close();

            Assert.Equal(new[]
            {
                "location http://127.0.0.1/app/next?x=1 False child",
                "location http://127.0.0.1:8080/other True child",
                "message {} * http://127.0.0.1 RootWindow1 child",
                "method close child"
            }, stub.Calls);
            // origin and port follow the URL set by replace, not the initial one.
            Assert.Equal("http://127.0.0.1:8080", proxy.location.origin);
            Assert.Equal("8080", proxy.location.port);
        }

        private class Stub : IWindowStub
        {
            public List<string> Calls { get; } = new List<string>();
            public Dictionary<string, IWindowStub> ReferencedWindows { get; } = new Dictionary<string, IWindowStub>();
            public string WindowName { get; set; }
            public string OpenerName { get; set; }
            public void PostMessage(string message, string targetOrigin, string origin, string sourceWindowId, string targetWindowId)
                => Calls.Add($"message {message} {targetOrigin} {origin} {sourceWindowId} {targetWindowId}");
            public void ExecuteWindowMethod(string method, string windowName) => Calls.Add($"method {method} {windowName}");
            public void SetLocationUrl(string url, bool noHistory, string windowName) => Calls.Add($"location {url} {noHistory} {windowName}");
            public void OnLocationChanged(string newLocationUrl, string windowName) { }
            public void OnWindowClosed(string windowName) { }
        }
    }
}
