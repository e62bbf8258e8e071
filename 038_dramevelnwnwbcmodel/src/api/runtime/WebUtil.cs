using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using dramevel.nw.nwbc.model.runtime;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.model.api.runtime
{
    /// <summary>Plain HTTP requests of the shell to the back end of a connection (service calls, icons, themes, logoff URLs).</summary>
    public static class WebUtil
    {
        /// <summary>Downloads an XML document (the shell shows a download window while it runs).</summary>
        public interface IXmlDownloader
        {
            Task<string> DownloadXml(string url);
        }

        public delegate object AsyncDelegate(ResponseData responseData);

        /// <summary>Called with a connection a navigation was found to lead to.</summary>
        public delegate object AsyncDelegateSubConnection(Connection subConnection);

        /// <summary>The answer to a request, read completely.</summary>
        public class ResponseData : IDisposable
        {
            private readonly MemoryStream _content;

            internal ResponseData(HttpStatusCode statusCode, string contentType, Encoding encoding, MemoryStream content)
            {
                StatusCode = statusCode;
                ContentType = contentType;
                Encoding = encoding;
                _content = content;
            }

            public HttpStatusCode StatusCode { get; }

            public bool IsSuccessful => (int)StatusCode >= 200 && (int)StatusCode < 300;

            public string ContentType { get; }

            public Encoding Encoding { get; }

            public long ContentLength => _content.Length;

            public string ContentString => Encoding.GetString(_content.ToArray());

            public Stream GetContentStream() => _content;

            public void Dispose() => _content.Dispose();
        }

        /// <summary>
        /// Sends a request and reads the answer; an answer with an error status is returned (not thrown).
        /// With <paramref name="setContextInformation"/> the connection's client and language go along as URL parameters;
        /// the stored cookies for the URL (those of the logon) go along as well, also where no connection is given.
        /// </summary>
        public static ResponseData SendHttpRequest(string url, Connection connection, string requestMethod = "GET",
            bool setContextInformation = false, string postData = null, bool allowAutoRedirect = true, int timeout = 100000,
            bool useDefaultCredentials = true)
        {
            if (setContextInformation && connection != null)
            {
                if (!string.IsNullOrEmpty(connection.Client))
                {
                    BaseUrlUtil.AddOrReplaceUrlParameter(ref url, "sap-client", connection.Client);
                }

                if (!string.IsNullOrEmpty(connection.Language))
                {
                    BaseUrlUtil.AddOrReplaceUrlParameter(ref url, "sap-language", connection.Language);
                }
            }

            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = requestMethod;
            request.AllowAutoRedirect = allowAutoRedirect;
            request.Timeout = timeout;
            request.UseDefaultCredentials = useDefaultCredentials;
            string cookies = Connection.GetStoredCookies(url).AsCookieString();
            if (cookies != null)
            {
                request.Headers[HttpRequestHeader.Cookie] = cookies;
            }

            if (postData != null)
            {
                byte[] body = Encoding.UTF8.GetBytes(postData);
                request.ContentType = "application/x-www-form-urlencoded";
                request.ContentLength = body.Length;
                using (Stream stream = request.GetRequestStream())
                {
                    stream.Write(body, 0, body.Length);
                }
            }

            HttpWebResponse response;
            try
            {
                response = (HttpWebResponse)request.GetResponse();
            }
            catch (WebException e) when (e.Response is HttpWebResponse errorResponse)
            {
                response = errorResponse;
            }

            using (response)
            using (Stream stream = response.GetResponseStream())
            {
                var content = new MemoryStream();
                stream?.CopyTo(content);
                content.Position = 0;
                Encoding encoding = Encoding.UTF8;
                try
                {
                    if (!string.IsNullOrEmpty(response.CharacterSet))
                    {
                        encoding = Encoding.GetEncoding(response.CharacterSet);
                    }
                }
                catch (ArgumentException)
                {
                }

                return new ResponseData(response.StatusCode, response.ContentType, encoding, content);
            }
        }

        public static Task<ResponseData> SendHttpRequestAsync(string url, Connection connection, string requestMethod = "GET",
            bool setContextInformation = false, string postData = null, bool allowAutoRedirect = true, int timeout = 100000,
            bool useDefaultCredentials = true) =>
            Task.Run(() => SendHttpRequest(url, connection, requestMethod, setContextInformation, postData, allowAutoRedirect, timeout,
                useDefaultCredentials));

        /// <summary>Sends a request in the background and hands the answer to <paramref name="responseHandler"/>; failures are logged.</summary>
        public static void AsyncDoHttpRequest(AsyncDelegate responseHandler, string url, Runtime runtime, string postData, bool setContextInformation)
        {
            Task.Run(() =>
            {
                try
                {
                    responseHandler(SendHttpRequest(url, null, postData == null ? "GET" : "POST", setContextInformation, postData));
                }
                catch (Exception e)
                {
                    Log.LogException(e, "AsyncDoHttpRequest(" + url + ") of ", runtime?.Name);
                    LogBodyOfWebException(e as WebException);
                }
            });
        }

        /// <summary>Logs the body of the error answer a web exception carries (nothing for null or no answer).</summary>
        public static void LogBodyOfWebException(WebException exception)
        {
            if (exception?.Response == null)
            {
                return;
            }

            using (var reader = new StreamReader(exception.Response.GetResponseStream() ?? Stream.Null))
            {
                Log.Error("Response body of failed request: ", reader.ReadToEnd());
            }
        }
    }
}
