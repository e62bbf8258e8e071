namespace dramevel.nw.nwbc.browser
{
    using System;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.IO;
    using System.Net;
    using System.Threading.Tasks;
    using dramevel.nw.nwbc.util.trace;
    using dramevel.nw.nwbc.util.win32;

    /// <summary>
    /// One HTTP request a browser control makes itself, beside the engine (IE: to open a connection ahead; Edge: a
    /// cross-domain frame's request). It is sent through .NET's HTTP stack, which also runs where WinINet is missing;
    /// the WinINet request flags that apply there are honoured.
    /// </summary>
    public class WinInetHttpRequest
    {
        /// <summary>The window the engine would show a request's dialogs on (the active browser control's).</summary>
        public static IntPtr ActiveWindowHandle { get; set; }

        public WinInetHttpRequest(Uri uri, string method)
        {
            Uri = uri;
            Method = method;
        }

        public Uri Uri { get; }

        public string Method { get; }

        public List<Native.InetRequestFlags> Flags { get; } = new List<Native.InetRequestFlags>();

        /// <summary>Request headers; a name added twice is sent twice.</summary>
        public NameValueCollection Headers { get; } = new NameValueCollection();

        public byte[] PostBody { get; set; }

        /// <summary>
        /// Sends the request and returns its HTTP status (0 when it failed or runs in the background).
        /// </summary>
        public int Send(int timeoutMs, bool followRedirects, bool keepAlive, bool useCache, bool ignoreCertificateErrors, ICredentials credentials, bool inBackground)
        {
            var request = Create(timeoutMs, followRedirects, useCache, keepAlive, ignoreCertificateErrors, credentials);
            Func<int> send = () =>
            {
                try
                {
                    using (var response = (HttpWebResponse)request.GetResponse())
                    {
                        return (int)response.StatusCode;
                    }
                }
                catch (WebException e)
                {
                    Log.Verbose("WinInetHttpRequest ", Method, " ", Uri, " failed: ", e.Message);
                    return (e.Response as HttpWebResponse) != null ? (int)((HttpWebResponse)e.Response).StatusCode : 0;
                }
            };
            if (inBackground)
            {
                Task.Run(send);
                return 0;
            }
            return send();
        }

        /// <summary>
        /// Sends the request with its headers and body; error statuses are answered like any other response.
        /// </summary>
        public async Task<WinInetHttpResponse> SendAsync(int timeoutMs, bool followRedirects, bool useCache, bool keepAlive,
            bool ignoreCertificateErrors, ICredentials credentials, bool readContent)
        {
            var request = Create(timeoutMs, followRedirects, useCache, keepAlive, ignoreCertificateErrors, credentials);
            if (PostBody != null)
            {
                using (var body = await request.GetRequestStreamAsync())
                {
                    await body.WriteAsync(PostBody, 0, PostBody.Length);
                }
            }

            HttpWebResponse response;
            try
            {
                response = (HttpWebResponse)await request.GetResponseAsync();
            }
            catch (WebException e) when (e.Response is HttpWebResponse errorResponse)
            {
                response = errorResponse;
            }
            return new WinInetHttpResponse(response, readContent);
        }

        /// <summary>
        /// The request with its headers. Without INTERNET_FLAG_NO_COOKIES the program's cookie container is used; redirects
        /// are followed only when asked for and INTERNET_FLAG_NO_AUTO_REDIRECT is not set. A timeout of 0 waits as long as
        /// the system does.
        /// </summary>
        private HttpWebRequest Create(int timeoutMs, bool followRedirects, bool useCache, bool keepAlive, bool ignoreCertificateErrors, ICredentials credentials)
        {
            var request = (HttpWebRequest)WebRequest.Create(Uri);
            request.Method = Method;
            request.AllowAutoRedirect = followRedirects && !Flags.Contains(Native.InetRequestFlags.INTERNET_FLAG_NO_AUTO_REDIRECT);
            request.KeepAlive = keepAlive;
            request.Credentials = credentials;
            if (timeoutMs > 0)
            {
                request.Timeout = timeoutMs;
            }
            if (!useCache)
            {
                request.CachePolicy = new System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore);
            }
            if (!Flags.Contains(Native.InetRequestFlags.INTERNET_FLAG_NO_COOKIES))
            {
                request.CookieContainer = new CookieContainer();
            }
            if (ignoreCertificateErrors)
            {
                request.ServerCertificateValidationCallback = (sender, certificate, chain, errors) => true;
            }
            foreach (string name in Headers)
            {
                foreach (string value in Headers.GetValues(name))
                {
                    SetHeader(request, name, value);
                }
            }
            return request;
        }

        private static void SetHeader(HttpWebRequest request, string name, string value)
        {
            switch (name.ToLowerInvariant())
            {
                case "accept": request.Accept = value; break;
                case "connection": break;
                case "content-length": break;
                case "content-type": request.ContentType = value; break;
                case "expect": break;
                case "host": request.Host = value; break;
                case "if-modified-since": request.IfModifiedSince = DateTime.Parse(value); break;
                case "referer": request.Referer = value; break;
                case "transfer-encoding": break;
                case "user-agent": request.UserAgent = value; break;
                default: request.Headers.Add(name, value); break;
            }
        }
    }

    /// <summary>The answer to a <see cref="WinInetHttpRequest"/>.</summary>
    public class WinInetHttpResponse
    {
        public WinInetHttpResponse(HttpWebResponse response, bool readContent)
        {
            StatusCode = response.StatusCode;
            // The raw response's status line comes first, as WinINet reports it under "Status".
            Headers["Status"] = "HTTP/" + response.ProtocolVersion + " " + (int)response.StatusCode + " " + response.StatusDescription;
            foreach (string name in response.Headers.AllKeys)
            {
                Headers[name] = string.Join("\n", response.Headers.GetValues(name) ?? new string[0]);
            }
            using (var stream = response.GetResponseStream())
            {
                var content = new MemoryStream();
                if (readContent && stream != null)
                {
                    stream.CopyTo(content);
                }
                content.Position = 0;
                ContentStream = content;
            }
            response.Close();
        }

        public HttpStatusCode StatusCode { get; }

        /// <summary>Response headers by name; several values of one name are joined by '\n'.</summary>
        public Dictionary<string, string> Headers { get; } = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public Stream ContentStream { get; }
    }
}
