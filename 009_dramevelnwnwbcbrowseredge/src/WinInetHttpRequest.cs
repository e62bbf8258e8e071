using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using dramevel.nw.nwbc.util.win32;

namespace dramevel.nw.nwbc.browser.edge
{
    /// <summary>
    /// One HTTP request made by the program itself, outside the browser (WinINet's request flags; the request is sent
    /// through .NET's HTTP stack, which also runs where WinINet is missing).
    /// </summary>
    internal class WinInetHttpRequest
    {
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
        /// Sends the request, without cookies (as with INTERNET_FLAG_NO_COOKIES: the caller sets the headers it wants);
        /// redirects are followed only when asked for and INTERNET_FLAG_NO_AUTO_REDIRECT is not set. A timeout of 0 waits as long
        /// as the system does. Error statuses are answered like any other response.
        /// </summary>
        public async Task<WinInetHttpResponse> SendAsync(int timeoutMs, bool followRedirects, bool useCache, bool keepAlive,
            bool ignoreCertificateErrors, ICredentials credentials, bool readContent)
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
    internal class WinInetHttpResponse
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
