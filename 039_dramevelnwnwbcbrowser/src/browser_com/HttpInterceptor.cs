namespace dramevel.nw.nwbc.browser_com.implementation.cookies
{
    using System;
    using dramevel.nw.nwbc.util.cookiestore;
    using dramevel.nw.nwbc.util.trace;

    /// <summary>
    /// The process-wide HTTP interceptor of the IE engine (the native BrowserUtil interceptor): it reports each
    /// request and response, documents that lack an emulation mode and security issues, and lets the listeners cancel
    /// a request or name the mode. The settings are kept here and handed on to hosts in other processes.
    /// </summary>
    public class HttpInterceptor
    {
        private static readonly HttpInterceptor __instance = new HttpInterceptor();
        private BrowserUtil.HttpInterceptorClass _native;

        public static HttpInterceptor Instance => __instance;

        public event EventHandler<HttpInterceptorRequestArgs> HttpInterceptorRequest;
        public event EventHandler<HttpInterceptorResponseArgs> HttpInterceptorResponse;
        public event EventHandler<HttpInterceptorEmulationModeMissingArgs> HttpInterceptorEmulationModeMissing;
        public event EventHandler<HttpInterceptorSecurityIssueArgs> HttpInterceptorSecurityIssue;

        /// <summary>A response set cookies: the url and its Set-Cookie headers (one per line).</summary>
        public event Action<string, string> CookiesSet;

        public bool IsStarted { get; private set; }

        /// <summary>Whether documents without a mode get the default emulation mode injected.</summary>
        public bool EmulationModeInjectionEnabled { get; set; }

        /// <summary>Whether connections to other https hosts are opened ahead (remote browser hosts only).</summary>
        public bool PreconnectCrossSites { get; set; }

        /// <summary>The interceptor's own trace level.</summary>
        public int TraceMode { get; set; }

        /// <summary>Security flags applied to requests of the trusted zone.</summary>
        public uint SecurityFlagsForTrustedZone { get; set; }

        /// <summary>Creates the native interceptor (once) and starts it; fails where the native library is missing.</summary>
        public void Start()
        {
            using (new Footprint())
            {
                if (_native == null)
                {
                    var native = new BrowserUtil.HttpInterceptorClass();
                    native.OnRequest += OnRequest;
                    native.OnResponse += OnResponse;
                    native.OnEmulationModeMissing += OnEmulationModeMissing;
                    native.OnSecurityIssue += OnSecurityIssue;
                    native.OnCookiesSet += OnCookiesSet;
                    native.OnTraceMessage += message => Log.Verbose("HttpInterceptor: ", message);
                    _native = native;
                }
                _native.Start();
                IsStarted = true;
            }
        }

        public void Stop()
        {
            using (new Footprint())
            {
                _native?.Stop();
                IsStarted = false;
            }
        }

        internal void OnRequest(string url, string headers, ref bool cancel)
        {
            var args = new HttpInterceptorRequestArgs { Url = url, Headers = headers, Cancel = cancel };
            HttpInterceptorRequest?.Invoke(this, args);
            cancel = args.Cancel;
        }

        internal void OnResponse(string response, string url, ref bool cancel)
        {
            var args = new HttpInterceptorResponseArgs { Url = url, Response = response, Cancel = cancel };
            HttpInterceptorResponse?.Invoke(this, args);
            cancel = args.Cancel;
        }

        internal void OnEmulationModeMissing(string url, ref string mode)
        {
            var args = new HttpInterceptorEmulationModeMissingArgs { Url = url, EmulationMode = mode };
            HttpInterceptorEmulationModeMissing?.Invoke(this, args);
            mode = args.EmulationMode;
        }

        internal void OnSecurityIssue(string url, string exe, ref bool cancel)
        {
            var args = new HttpInterceptorSecurityIssueArgs { Url = url, Cancel = cancel };
            HttpInterceptorSecurityIssue?.Invoke(this, args);
            cancel = args.Cancel;
        }

        /// <summary>The cookies go into the program's store once the cookie handler takes them (its interception started).</summary>
        internal void OnCookiesSet(string url, string cookieHeaders)
        {
            if (CookieHandler.Instance.IsHttpInterceptionStarted)
            {
                CookieHandler.Instance.OnExternalResponse(CookieHandler.Instance.GetInternalCookieStore().ID, url, cookieHeaders);
            }
            CookiesSet?.Invoke(url, cookieHeaders);
        }

        public class HttpInterceptorRequestArgs : EventArgs
        {
            public string Url { get; set; }
            public string Headers { get; set; }
            public bool Cancel { get; set; }
        }

        public class HttpInterceptorResponseArgs : EventArgs
        {
            public string Url { get; set; }
            public string Response { get; set; }
            public bool Cancel { get; set; }
        }

        public class HttpInterceptorEmulationModeMissingArgs : EventArgs
        {
            public string Url { get; set; }
            public string EmulationMode { get; set; }
        }

        public class HttpInterceptorSecurityIssueArgs : EventArgs
        {
            public string Url { get; set; }
            public bool Cancel { get; set; }
        }
    }
}
