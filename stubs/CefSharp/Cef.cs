// Stand-in for CefSharp's process-wide part (Cef, CefSettings, CefSharpSettings, the global cookie store, mime types).
// Cef.Initialize keeps the settings the stand-in engine reads (custom schemes, log file); there is no native CEF to start.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace CefSharp
{
    public static class Cef
    {
        private static readonly CookieManager GlobalCookieManager = new CookieManager();

        internal static CefSettings Settings { get; private set; }

        public static bool IsInitialized => Settings != null;

        public static string CefVersion => CefVersionInfo.CefVersion;

        public static string ChromiumVersion => CefVersionInfo.ChromiumVersion;

        /// <summary>Succeeds once per process, like CEF itself.</summary>
        public static bool Initialize(CefSettings cefSettings)
        {
            return Initialize(cefSettings, true, null);
        }

        /// <summary>
        /// performDependencyCheck is ignored here, whereas CefSharp checks that its native files
        /// are present before starting.
        /// </summary>
        public static bool Initialize(CefSettings cefSettings, bool performDependencyCheck, IBrowserProcessHandler browserProcessHandler)
        {
            // A repeated call returns false in this stub, whereas CefSharp throws, since CEF can
            // be started only once per process.
            if (IsInitialized)
            {
                return false;
            }
            Settings = cefSettings;
            browserProcessHandler?.OnContextInitialized();
            return true;
        }

        /// <summary>The stand-in does its work on its own tasks, so an external pump finds nothing queued.</summary>
        public static void DoMessageLoopWork()
        {
        }

        /// <summary>Nothing to switch: the stand-in draws through WinForms, which scales by itself.</summary>
        public static void EnableHighDPISupport()
        {
        }

        public static ICookieManager GetGlobalCookieManager()
        {
            return GlobalCookieManager;
        }

        internal static CookieManager Cookies => GlobalCookieManager;
    }

    public class CefSettings
    {
        public CommandLineArgDictionary CefCommandLineArgs { get; } = new CommandLineArgDictionary();
        public string BrowserSubprocessPath { get; set; } = "CefSharp.BrowserSubprocess.exe";
        public string LogFile { get; set; }
        public LogSeverity LogSeverity { get; set; } = LogSeverity.Default;
        public string Locale { get; set; }
        public int UncaughtExceptionStackSize { get; set; }
        public bool MultiThreadedMessageLoop { get; set; } = true;
        public bool ExternalMessagePump { get; set; }
        public string CachePath { get; set; }

        internal List<CefCustomScheme> CustomSchemes { get; } = new List<CefCustomScheme>();

        public void RegisterScheme(CefCustomScheme scheme)
        {
            CustomSchemes.Add(scheme);
        }
    }

    /// <summary>Command line switches; a switch added twice keeps both values, comma-joined like Chromium's feature lists.</summary>
    public class CommandLineArgDictionary
    {
        private readonly Dictionary<string, string> _args = new Dictionary<string, string>();

        public void Add(string key, string value)
        {
            _args[key] = _args.TryGetValue(key, out var old) ? old + "," + value : value;
        }

        public Dictionary<string, string>.KeyCollection Keys => _args.Keys;

        public string this[string key] => _args[key];
    }

    public class CefCustomScheme
    {
        public string SchemeName { get; set; }
        public ISchemeHandlerFactory SchemeHandlerFactory { get; set; }
    }

    /// <summary>Process switches read before Cef.Initialize; the stand-in starts no CEF processes they could affect.</summary>
    public static class CefSharpSettings
    {
        public static bool ConcurrentTaskExecution { get; set; }
        public static bool EnablePerMonitorDpi { get; set; }
        public static bool SecureDllLoadingForChromium { get; set; }
    }

    public class ResourceHandler
    {
        /// <summary>
        /// Only these fifteen extensions are known. CefSharp's table is far larger, so an extension
        /// such as .mp4 or .woff gets application/octet-stream here but a real type there.
        /// </summary>
        private static readonly Dictionary<string, string> MimeTypes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { ".html", "text/html" }, { ".htm", "text/html" }, { ".js", "text/javascript" }, { ".css", "text/css" },
            { ".txt", "text/plain" }, { ".xml", "text/xml" }, { ".json", "application/json" }, { ".png", "image/png" },
            { ".gif", "image/gif" }, { ".jpg", "image/jpeg" }, { ".jpeg", "image/jpeg" }, { ".svg", "image/svg+xml" },
            { ".ico", "image/x-icon" }, { ".pdf", "application/pdf" }, { ".zip", "application/zip" }
        };

        /// <summary>Mime type for a file extension (with or without the dot); unknown ones are binary.</summary>
        public static string GetMimeType(string extension)
        {
            if (string.IsNullOrEmpty(extension))
            {
                return "application/octet-stream";
            }
            if (!extension.StartsWith("."))
            {
                extension = "." + extension;
            }
            return MimeTypes.TryGetValue(extension, out var mime) ? mime : "application/octet-stream";
        }
    }

    /// <summary>The browser's cookie store, shared by every browser of the process like CEF's global one.</summary>
    internal class CookieManager : ICookieManager
    {
        private readonly List<Cookie> _cookies = new List<Cookie>();

        /// <summary>
        /// The visitor runs synchronously on the caller's thread before this returns, whereas CEF
        /// calls it later on its own IO thread.
        /// </summary>
        public bool VisitAllCookies(ICookieVisitor visitor)
        {
            return Visit(Snapshot(c => true), visitor);
        }

        public bool VisitUrlCookies(string url, bool includeHttpOnly, ICookieVisitor visitor)
        {
            var uri = new Uri(url);
            return Visit(Snapshot(c => Matches(c, uri) && (includeHttpOnly || !c.HttpOnly)), visitor);
        }

        public bool SetCookie(string url, Cookie cookie)
        {
            var uri = new Uri(url);
            if (string.IsNullOrEmpty(cookie.Domain))
            {
                cookie.Domain = uri.Host;
            }
            if (string.IsNullOrEmpty(cookie.Path))
            {
                cookie.Path = "/";
            }
            lock (_cookies)
            {
                _cookies.RemoveAll(c => c.Name == cookie.Name && c.Domain == cookie.Domain && c.Path == cookie.Path);
                if (cookie.Expires == null || cookie.Expires > DateTime.Now)
                {
                    _cookies.Add(cookie);
                }
            }
            return true;
        }

        /// <summary>Cookies a request to this address carries.</summary>
        internal List<Cookie> CookiesFor(Uri uri)
        {
            return Snapshot(c => Matches(c, uri));
        }

        private static bool Matches(Cookie cookie, Uri uri)
        {
            var domain = cookie.Domain.TrimStart('.');
            bool domainOk = uri.Host.Equals(domain, StringComparison.OrdinalIgnoreCase)
                            || uri.Host.EndsWith("." + domain, StringComparison.OrdinalIgnoreCase);
            return domainOk && uri.AbsolutePath.StartsWith(cookie.Path ?? "/")
                   && (!cookie.Secure || uri.Scheme == Uri.UriSchemeHttps)
                   && (cookie.Expires == null || cookie.Expires > DateTime.Now);
        }

        private List<Cookie> Snapshot(Func<Cookie, bool> filter)
        {
            lock (_cookies)
            {
                return _cookies.Where(filter).ToList();
            }
        }

        private bool Visit(List<Cookie> cookies, ICookieVisitor visitor)
        {
            using (visitor)
            {
                for (int i = 0; i < cookies.Count; i++)
                {
                    bool delete = false;
                    bool goOn = visitor.Visit(cookies[i], i, cookies.Count, ref delete);
                    if (delete)
                    {
                        lock (_cookies)
                        {
                            _cookies.Remove(cookies[i]);
                        }
                    }
                    if (!goOn)
                    {
                        break;
                    }
                }
            }
            return true;
        }
    }
}
