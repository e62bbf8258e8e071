namespace dramevel.nw.nwbc.browser.ie.util
{
    using System;
    using System.Collections.Generic;
    using System.Net;
    using System.Runtime.InteropServices;
    using System.Threading.Tasks;
    using dramevel.nw.nwbc.util.trace;
    using dramevel.nw.nwbc.util.win32;

    /// <summary>
    /// An HTTP request the IE control makes itself, beside the engine (to open a connection ahead). It is sent through
    /// .NET's HTTP stack; the WinINet flags that apply there are honoured.
    /// </summary>
    internal class WinInetHttpRequest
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

        /// <summary>
        /// Sends the request and returns its HTTP status (0 when it failed or runs in the background). Without
        /// INTERNET_FLAG_NO_COOKIES the program's cookie container is used.
        /// </summary>
        public int Send(int timeoutMs, bool followRedirects, bool keepAlive, bool useCache, bool ignoreCertificateErrors, ICredentials credentials, bool inBackground)
        {
            var request = (HttpWebRequest)WebRequest.Create(Uri);
            request.Method = Method;
            request.Timeout = timeoutMs;
            request.AllowAutoRedirect = followRedirects && !Flags.Contains(Native.InetRequestFlags.INTERNET_FLAG_NO_AUTO_REDIRECT);
            request.KeepAlive = keepAlive;
            request.Credentials = credentials;
            if (!Flags.Contains(Native.InetRequestFlags.INTERNET_FLAG_NO_COOKIES))
            {
                request.CookieContainer = new CookieContainer();
            }
            if (ignoreCertificateErrors)
            {
                request.ServerCertificateValidationCallback = (sender, certificate, chain, errors) => true;
            }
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
    }

    /// <summary>The cookie jar of the IE engine (WinINet).</summary>
    internal static class WinInetHelper
    {
        [DllImport("wininet.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern bool InternetSetCookie(string url, string cookieName, string cookieData);

        /// <summary>Puts the cookie into the engine's jar for <paramref name="uri"/>, so the engine sends it.</summary>
        public static bool SetCookie(Uri uri, Cookie cookie)
        {
            var data = cookie.Value + "; path=" + (string.IsNullOrEmpty(cookie.Path) ? "/" : cookie.Path);
            if (!string.IsNullOrEmpty(cookie.Domain))
            {
                data += "; domain=" + cookie.Domain;
            }
            if (cookie.Expires != DateTime.MinValue)
            {
                data += "; expires=" + cookie.Expires.ToUniversalTime().ToString("R");
            }
            if (cookie.Secure)
            {
                data += "; secure";
            }
            return InternetSetCookie(uri.GetLeftPart(UriPartial.Path), cookie.Name, data);
        }
    }

    internal static class RuntimeUtil
    {
        /// <summary>
        /// A url cut down to its path for a POST keeps the intent (the "#..." fragment) of the full url it came from:
        /// the fragment is added to <paramref name="url"/>, and <paramref name="intent"/> becomes the fragment's text
        /// (empty when the full url has none).
        /// </summary>
        public static void AddIntentIfNeeded(ref string url, ref string intent)
        {
            var hash = intent?.IndexOf('#') ?? -1;
            if (hash < 0)
            {
                intent = "";
                return;
            }
            if (url.IndexOf('#') < 0)
            {
                url += intent.Substring(hash);
            }
            intent = intent.Substring(hash + 1);
        }
    }

    internal static class FlagExtensions
    {
        /// <summary>Whether all bits of <paramref name="flag"/> are set in <paramref name="flags"/>.</summary>
        public static bool IsFlagSet(this uint flags, Enum flag)
        {
            var bits = Convert.ToUInt32(flag);
            return (flags & bits) == bits;
        }
    }
}
