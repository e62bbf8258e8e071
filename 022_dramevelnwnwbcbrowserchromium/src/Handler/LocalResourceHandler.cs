using CefSharp;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using dramevel.nw.nwbc.util.win32;
using System;
using System.IO;
using System.Text;
using System.Threading.Tasks;

namespace dramevel.nw.nwbc.browser.chromium.Handler
{
    /// <summary>
    /// Implement this interface to load the embedded Browser's resources from an external source.
    /// To load the resource, you need an implementation of IResourceHandler
    /// </summary>
    internal class LocalResourceHandler : IResourceHandler
    {
        #region Member
        private string _mimeType;
        private MemoryStream _stream;
        #endregion

        #region public method
        /// <summary>
        /// Begin processing the Request. Returns true if the request is handled; the callback
        /// is executed asynchronously once the data is available.
        /// </summary>
        /// <param name="request">IRequest object</param>
        /// <param name="callback">ICallback object </param>
        public bool ProcessRequest(IRequest request, ICallback callback)
        {
            // Checked first, so a res URL that also contains the script name is served as the
            // script.
            if (request.Url.ToLowerInvariant().Contains("sapbc-external.js"))
            {
                return ProcessExternalJs(request, callback);
            }
            // Any other URL is declined and its callback disposed right away, since this handler
            // will never continue it.
            if (request.Url.ToLowerInvariant().StartsWith("res://nwbc.exe/"))
            {
                return ProcessResScheme(request, callback);
            }
            // Returning false without continuing tells the browser this handler will not serve the
            // request.
            callback.Dispose();
            return false;
        }

        /// <summary>
        /// processRequest method will be called on threadpoolthread.
        /// </summary>
        private bool ProcessResScheme(IRequest request, ICallback callback)
        {
            Uri resUri = new Uri(request.Url);
            string fileName = resUri.AbsolutePath.TrimStart('/');

            if (request.Url.ToLowerInvariant().StartsWith("res://nwbc.exe/"))
            {
                Task.Run(() =>
                {
                    // The using block disposes the callback once Continue has been called.
                    using (callback)
                    {
                        // execute the callback to get data from NWBC.exe and set mime type
                        try
                        {
                            var imageBytes = Native.FindResource("NWBC.exe", fileName, Native.Win32ResourceType.RT_HTML);
                            // On failure _stream stays null, and the response is then sent with
                            // length 0 and OK status.
                            _stream = new MemoryStream(imageBytes);
                        }
                        catch (Exception)
                        {
                            Log<Ambits.Chrome>.Warn("Cannot load resource from NWBC.exe with name => " + fileName);
                        }

                        var extension = Path.GetExtension(fileName);
                        // The MIME type comes from the extension even when loading failed.
                        _mimeType = ResourceHandler.GetMimeType(extension);

                        callback.Continue();
                    }
                });
                // True means the request is accepted; headers are read only after
                // callback.Continue.
                return true;
            }
            callback.Dispose();
            return false;
        }

        /// <summary>
        /// Return true here and execute the callback when you have data for the response
        /// processRequest method will be called on threadpoolthread.
        /// </summary>
        private bool ProcessExternalJs(IRequest request, ICallback callback)
        {
            // File provided by Frontend that contains the document.external implementation
            if (request.Url.ToLowerInvariant().Contains("sapbc-external.js"))
            {
                Task.Run(() =>
                {
                    using (callback)
                    {
                        // build the script content and set mime type
                        try
                        {
                            var uri = new Uri(request.Url);
                            var queryValues = ConvertUtils.ParseQueryString(uri.Query, true);
                            // A missing "type" or "sid" key ends up in the catch block, and the
                            // script is served empty.
                            var frameType = ConvertUtils.Base64Decode(queryValues["type"]);
                            var sid = ConvertUtils.Base64Decode(queryValues["sid"]);

                            string content = "";
                            content += "window.console.log(\"SAP Business Client is loading sapbc-external.js into V8 context\");\n";
                            var extenalJS = Resource.ResourceManager.GetString("external");
                            // Only the exact uppercase "FIORI" selects the Fiori variant.
                            if (frameType.IsSet() && frameType == "FIORI")
                            {
                                extenalJS = Resource.ResourceManager.GetString("externalFiori");
                            }

                            if (sid.IsSet())
                            {
                                // Escaped so the session id cannot end the string literal or
                                // inject markup inside the script.
                                var sidLiteral = EscapeJsString(sid);
                                // Works only if the resource contains this exact empty assignment
                                // text; otherwise the id is not put into the script.
                                extenalJS = extenalJS.Replace("this.sessionId = \"\";", "this.sessionId = \"" + sidLiteral + "\";");
                                var traceText = "Current session id for window external is: " + sidLiteral;
                                content += "window.console.log(\"" + traceText + "\");\n";
                            }

                            // Make external and extension apis available
                            content += extenalJS;
                            content += Resource.ResourceManager.GetString("lsapi");
                            content += Resource.ResourceManager.GetString("epcm");
                            content += Resource.ResourceManager.GetString("shellApi");
                            content += Resource.ResourceManager.GetString("systeminfo");
                            content += Resource.ResourceManager.GetString("node");
                            content += Resource.ResourceManager.GetString("dataContext");

                            content += "\n";
                            // Runs after all APIs are defined and reports the URL and whether this
                            // is the top-level frame.
                            content += "window.external.scriptReady('' + window.location, window.top == window.self);\n";

                            // this line MUST be at the end of the file !
                            content += "//# sourceURL=sapbc-external.js";

                            var contentBytes = Encoding.UTF8.GetBytes(content);
                            _stream = new MemoryStream(contentBytes);
                        }
                        catch (Exception)
                        {
                            Log<Ambits.Chrome>.Warn("Cannot load sapbc-external.js");
                        }

                        // Set even on failure, so the empty response is still typed as JavaScript.
                        _mimeType = ResourceHandler.GetMimeType(".js");
                        callback.Continue();
                    }
                });
                return true;
            }
            callback.Dispose();
            return false;
        }

        /// <summary>
        /// Encodes a value for use inside a double-quoted JavaScript string literal.
        /// </summary>
        private static string EscapeJsString(string value)
        {
            var sb = new StringBuilder(value.Length);
            foreach (char c in value)
            {
                if (c < 0x20 || c == '"' || c == '\'' || c == '\\' || c == '<' || c == '>' || c == '&'
                    || c == '\u2028' || c == '\u2029')
                {
                    sb.Append("\\u").Append(((int)c).ToString("x4"));
                }
                else
                {
                    sb.Append(c);
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// Retrieve response headers.Populate parameter for responseLength with the number
        /// of bytes that will be streamed(use -1 for chunked / unknown length. To redirect
        /// the request to a new URL populate parameter redirectUrl with the new URL and also modify
        /// parameter response as need.
        /// </summary>
        /// <param name="response"> response object </param>
        /// <param name="responseLength">parameter for responseLength</param>
        /// <param name="redirectUrl">a new URL</param>
        public void GetResponseHeaders(IResponse response, out long responseLength, out string redirectUrl)
        {
            // 0 when no data was prepared, which results in an empty body.
            responseLength = _stream?.Length ?? 0L;
            redirectUrl = null;
            response.StatusCode = (int)System.Net.HttpStatusCode.OK;
            response.StatusText = "OK";
            response.MimeType = _mimeType;
        }

        /// <summary>
        /// Copies the prepared data into dataOut synchronously. Returns true while data
        /// was read and false when no more data is available.
        /// </summary>
        /// <param name="dataOut">data output </param>
        /// <param name="bytesRead">bytes to read</param>
        /// <param name="callback">current callback object</param>
        public bool ReadResponse(Stream dataOut, out int bytesRead, ICallback callback)
        {
            // The data is read synchronously, so the callback is not needed.
            callback.Dispose();

            // Being null here means preparation failed, so no body is sent.
            if (_stream == null)
            {
                bytesRead = 0;
                return false;
            }

            try
            {
                // Populate the out params
                var dataInBytes = new byte[dataOut.Length];
                // Reads up to the output capacity; later calls continue where the stream stopped.
                bytesRead = _stream.Read(dataInBytes, 0, dataInBytes.Length);
                // The whole buffer is written even when fewer bytes were read, so the trailing
                // bytes are zeros; bytesRead tells the browser how many are valid.
                dataOut.Write(dataInBytes, 0, dataInBytes.Length);
                // False once the stream is exhausted ends the response.
                return bytesRead > 0;
            }
            catch (Exception ex)
            {
                Log.Error("Exception in ResSchemeHandler.ReadResponse: " + ex.Message);
            }

            bytesRead = 0;
            return false;
        }

        /// <summary>
        /// cookies are always allowed
        /// </summary>
        /// <param name="cookie">current cookie data</param>
        /// <returns></returns>
        public bool CanGetCookie(Cookie cookie)
        {
            return true;
        }

        /// <summary>
        /// cookies are always allowed
        /// </summary>
        /// <param name="cookie">current cookie data</param>
        /// <returns></returns>
        public bool CanSetCookie(Cookie cookie)
        {
            return true;
        }

        public void Cancel()
        {
        }

        /// <summary>
        /// Cleanup (not supported in my context)
        /// </summary>
        public void Dispose()
        {
        }

        #endregion
    }
}
