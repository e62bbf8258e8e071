/*
 * Builds the process-wide Chromium configuration at startup and then serves the values it
 * captured. Init reads the NWBC configuration into a CefSettings object: the res scheme, log file
 * and severity, locale, cache path and command-line switches. It writes a verbose dump of the
 * result to the trace and stores several values in static properties. It then checks that
 * libcef.dll matches the bundled CEF version and only then calls Cef.Initialize. When the
 * multi-threaded loop is off, it uses BrowserProcessHandler to pump messages on the calling
 * thread's synchronization context. The other members are helpers read later: config lookups
 * mapped to CefState, the download folder, font size, trace output and free cache space.
 */
using CefSharp;
using CefSharp.WinForms;
using dramevel.nw.nwbc.browser.chromium.Handler;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.cache;
using dramevel.nw.nwbc.util.cookiestore;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using dramevel.nw.nwbc.util.win32;
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using Chrome = dramevel.nw.nwbc.util.trace.ambit.Ambits.Chrome;

namespace dramevel.nw.nwbc.browser.chromium.util
{

    public static class Settings
    {

        public static Action<bool> DownloadBarVisibleChanged;

        /// <summary>
        /// Cef.Initialize must run before any browser is created. When renderer accessibility is
        /// forced, TaskScheduler.FromCurrentSynchronizationContext needs a current synchronization
        /// context (a UI thread) or it throws. If libcef.dll does not match, Init throws
        /// CefWrongFileVersionException and CEF stays uninitialized.
        /// </summary>
        public static void Init()
        {
            // CEF binaries are expected in a cef subfolder of the application base. This path is
            // used for the subprocess executable and for the libcef.dll version check.
            var cefPath = Path.Combine(AppDomain.CurrentDomain.SetupInformation.ApplicationBase, "cef");

            var settings = new CefSettings();

            var customScheme = new CefCustomScheme
            {
                SchemeName = "res",
                SchemeHandlerFactory = new SchemeHandlerFactory(),

            };

            // The res scheme is registered globally with SchemeHandlerFactory, so every browser
            // created afterwards can load res: URLs through it.
            settings.RegisterScheme(customScheme);

            // The process id in the name gives each running instance its own CEF log, for example
            // CEF.#1234.log in the NWBC log folder.
            settings.LogFile = LogInfrastructure.GetLogFolder() + "\\CEF.#" + Process.GetCurrentProcess().Id + ".log";
            settings.LogSeverity = LogSeverityFromTraceLevel();
            // Path.Combine keeps the default subprocess path unchanged if it is already rooted,
            // and otherwise places it under the cef folder.
            settings.BrowserSubprocessPath = Path.Combine(cefPath, settings.BrowserSubprocessPath);

            // Set language in case a language is set in the advanced section of NWBC Admin
            var currentLanguage = CurrentLanguage;
            // CurrentLanguage is null when no client language is configured, which leaves CEF's
            // own locale choice in place.
            if (currentLanguage.IsSet())
            {
                settings.Locale = currentLanguage;
            }

            // 5 is Default
            if (settings.LogSeverity != LogSeverity.Disable)
            {
                // A non-zero stack size makes CEF capture stack traces for uncaught JavaScript
                // exceptions. It is set only when CEF logging is not disabled.
                settings.UncaughtExceptionStackSize = 5;
            }

            CefSharpSettings.ConcurrentTaskExecution = true;

            Log<Chrome>.Verbose(settings.BrowserSubprocessPath);

            SecuritySettings.Instance.Init();
            DownloadManager.Instance.Init();

            var sb = new StringBuilder();
            sb.AppendLine("\n##### CEF Version Info ############################################################################################################################################################");
            sb.AppendLine();
            sb.AppendLine("CEF Version: " + Cef.CefVersion);
            sb.AppendLine("Chromium Version: " + Cef.ChromiumVersion);
            sb.AppendLine();

            // GetConfigValue<bool> maps the setting to Enabled or Disabled, so each comparison
            // below is true only for a stored true.
            var enableDpi = GetConfigValue<bool>(CfgEnums.NWBC_CHROMIUM_PER_MONITOR_DPI);
            CefSharpSettings.EnablePerMonitorDpi = (enableDpi == CefState.Enabled);

            var secureDllLoad = GetConfigValue<bool>(CfgEnums.NWBC_CHROMIUM_SECURE_DLL_LOAD);
            CefSharpSettings.SecureDllLoadingForChromium = (secureDllLoad == CefState.Enabled);

            var winHttpProxyResolver = GetConfigValue<bool>(CfgEnums.NWBC_CHROMIUM_WINHTTP_PROXY_RESOLVER);
            if (winHttpProxyResolver == CefState.Enabled) { settings.CefCommandLineArgs.Add("winhttp-proxy-resolver", "1"); }

            var certErrorHandling = NwbcConfiguration.Instance.GetChromiumSettingsValue<CertificateErrorMode>(CfgEnums.NWBC_CHROMIUM_SECURITY_ON_CERTIFICATE_ERROR);
            if (certErrorHandling == CertificateErrorMode.Ignore) { settings.CefCommandLineArgs.Add("ignore-certificate-errors", "1"); }

            var certTls1Min = NwbcConfiguration.Instance.GetChromiumSettingsValue<string>(CfgEnums.NWBC_CHROMIUM_SECURITY_TLS1MIN_VERSION);
            // A TLS bound is passed only when the configured text contains tls1, in any case. The
            // unchanged text, not the lowercased copy, becomes the switch value.
            if (certTls1Min.IsSet() && certTls1Min.ToLowerInvariant().Contains("tls1")) { settings.CefCommandLineArgs.Add("ssl-version-min", certTls1Min); }

            var certTls1Max = NwbcConfiguration.Instance.GetChromiumSettingsValue<string>(CfgEnums.NWBC_CHROMIUM_SECURITY_TLS1MAX_VERSION);
            if (certTls1Max.IsSet() && certTls1Max.ToLowerInvariant().Contains("tls1")) { settings.CefCommandLineArgs.Add("ssl-version-max", certTls1Max); }

            var doRendererDebugging = GetConfigValue<bool>(CfgEnums.NWBC_CHROMIUM_RENDERER_DEBUG);
            if (doRendererDebugging == CefState.Enabled) { settings.CefCommandLineArgs.Add("renderer-startup-dialog", "1"); }

            var doGpuDisabling = GetConfigValue<bool>(CfgEnums.NWBC_CHROMIUM_DISABLE_GPU);
            if (doGpuDisabling == CefState.Enabled) {
                settings.CefCommandLineArgs.Add("disable-gpu", "1");
                settings.CefCommandLineArgs.Add("disable-gpu-compositing", "1");
            }

            var doPopupDuringUnloadEvent = GetConfigValue<bool>(CfgEnums.NWBC_CHROMIUM_POPUPS_DURING_UNLOAD);
            // Both feature names go into a single enable-features value, separated by a comma.
            if (doPopupDuringUnloadEvent == CefState.Enabled) { settings.CefCommandLineArgs.Add("enable-features", "AllowSyncXHRInPageDismissal,AllowPopupsDuringPageUnload"); }

            var removeSameSiteAndSecure = GetConfigValue<bool>(CfgEnums.NWBC_CHROMIUM_DISABLE_CHROME_COOKIE_RESTRICTION);
            if (removeSameSiteAndSecure == CefState.Enabled) { settings.CefCommandLineArgs.Add("disable-features", "CookiesWithoutSameSiteMustBeSecure,SameSiteByDefaultCookies"); }

            // Added unconditionally, unlike the switches above.
            settings.CefCommandLineArgs.Add("disable-site-isolation-trials", "1");

            // Enabled forces accessibility on and Disabled turns it off. Any other state adds
            // neither switch. Only Enabled also moves CEF to the external message pump, which
            // later makes Init pass a BrowserProcessHandler to Cef.Initialize.
            ForceRendererAccessibility = NwbcConfiguration.Instance.GetChromiumSettingsValue<FeatureState>(CfgEnums.NWBC_CHROMIUM_FORCE_RENDERER_ACCESSIBILITY);
            if (ForceRendererAccessibility == FeatureState.Enabled)
            {
                settings.CefCommandLineArgs.Add("force-renderer-accessibility", "1");
                settings.MultiThreadedMessageLoop = false;   // necessary for renderer accessibility to work
                settings.ExternalMessagePump = true;    // necessary for renderer accessibility to work

            } else if (ForceRendererAccessibility == FeatureState.Disabled)
            {
                settings.CefCommandLineArgs.Add("disable-renderer-accessibility", "1");
            }

            // Parameters defined in the configuration are added after the built-in ones.
            // StringDictionary stores its keys in lower case, so they arrive lowercased.
            var customCommandLineArgs = NwbcConfiguration.Instance.GetChromiumSettingsValue<System.Collections.Specialized.StringDictionary>(CfgEnums.NWBC_CHROMIUM_CUSTOM_CMD_LINE_PARAMETER);
            if (customCommandLineArgs != null)
            {
                foreach (string key in customCommandLineArgs.Keys)
                {
                    settings.CefCommandLineArgs.Add(key, customCommandLineArgs[key]);
                }
            }

            sb.AppendLine("###### Command line arguments #####################################################################################################################################################");
            sb.AppendLine();
            // The dump lists the final command line, including the custom parameters added just
            // above.
            foreach (string key in settings.CefCommandLineArgs.Keys)
            {
                sb.AppendLine(key + " = " + settings.CefCommandLineArgs[key]);
            }
            sb.AppendLine();

            sb.AppendLine("###### Security Settings ###########################################################################################################################################################");
            sb.AppendLine();
            foreach (SecuritySettingState current in SecuritySettings.Instance.ListOfSettings.Values)
            {
                sb.AppendLine(current.Type + " = " + current.ConvertStateToBool.ToString() + " => Whitelist: " + current.ConvertWhitelistToString);
            }

            // Read here only for the trace dump; this value is not applied to the CEF settings.
            var exposeWindowExternalInSameOriginSubFrames = NwbcConfiguration.Instance.GetChromiumSettingsValue<bool>(CfgEnums.NWBC_CHROMIUM_EXPOSE_WINDOW_EXTERNAL_IN_SUB_FRAMES);
            sb.AppendLine("ExposeWindowExternalInSameOriginSubFrames: " + exposeWindowExternalInSameOriginSubFrames.ToString());

            CertificateErrorMode securityOnCertificateError = NwbcConfiguration.Instance.GetChromiumSettingsValue<CertificateErrorMode>(CfgEnums.NWBC_CHROMIUM_SECURITY_ON_CERTIFICATE_ERROR);
            sb.AppendLine("CertificateErrorHandling: " + securityOnCertificateError);
            sb.AppendLine();

            sb.AppendLine("###### Download Path ##############################################################################################################################################################");
            sb.AppendLine();
            string downloadPath = DownloadPath;
            sb.AppendLine(downloadPath);
            sb.AppendLine("EnableFileExecutionAfterDownload: " + DownloadManager.StateEnableExecution.ToString());
            sb.AppendLine("Extension-Whitelist: " + String.Join(", ", DownloadManager.ExtensionWhitelist));
            sb.AppendLine();

            sb.AppendLine("###### Local Chromium Cache #################################################################################################################################################################");
            sb.AppendLine();
            bool useLocalCache = NwbcConfiguration.Instance.GetChromiumSettingsValue<bool>(CfgEnums.NWBC_CHROMIUM_USE_LOCAL_CACHE);
            ChromiumParallelCacheMode ParallelCacheMode = NwbcConfiguration.Instance.GetChromiumSettingsValue<ChromiumParallelCacheMode>(CfgEnums.NWBC_CHROMIUM_PARALLEL_CACHE_MODE);
            // With the local cache on, ChromiumCache decides the actual folder from the parallel
            // cache mode and whether the primary folder is locked. The result is kept in CachePath
            // for GetFreeBytesOfBrowserCache. Without it, CachePath stays unset.
            if (useLocalCache)
            {
                CacheManager chromiumCache = CacheManagerFactory.GetCacheManager(CacheManagerType.Chromium);
                string primaryCachePath = chromiumCache.PathToStorage;
                bool primaryLocked;
                settings.CachePath = ChromiumCache.ActualPathToStorage(ParallelCacheMode, out primaryLocked);
                sb.AppendLine("Primary cache path: " + primaryCachePath);
                sb.AppendLine("Primary cache path is locked: " + primaryLocked.ToString());
                sb.AppendLine("Actual Cache path: " + settings.CachePath);
                sb.AppendLine("Parallel cache mode: " + ParallelCacheMode);
                CachePath = settings.CachePath;
            }
            else
            {
                sb.AppendLine("Not defined. Using In-Memory Cache");
            }

            // The limit is logged as megabytes.
            StorageQuotaLimit = NwbcConfiguration.Instance.GetChromiumSettingsValue<int>(CfgEnums.NWBC_CHROMIUM_STORAGE_LIMIT);
            sb.AppendLine("Storage Quota limit: " + StorageQuotaLimit + " MB");
            sb.AppendLine();

            sb.AppendLine("###### AccessibilityState #################################################################################################################################################################");
            sb.AppendLine();
            sb.AppendLine("ForceRendererAccessibility: " + ForceRendererAccessibility);
            sb.AppendLine("MultiThreadedMessageLoop: " + settings.MultiThreadedMessageLoop.ToString());
            sb.AppendLine("ExternalMessagePump: " + settings.ExternalMessagePump.ToString());
            sb.AppendLine();

            // The whole dump is written as one verbose trace entry.
            Log<Chrome>.Verbose(sb);

            // These flags are set only here, so later changes to the configuration do not affect
            // them until Init runs again.
            TraceResponseFilter = NwbcConfiguration.Instance.GetChromiumSettingsValue<bool>(CfgEnums.NWBC_CHROMIUM_TRACE_RESPONSE_FILTER);
            AdvancedTraceActivated = NwbcConfiguration.Instance.GetChromiumSettingsValue<bool>(CfgEnums.NWBC_ADV_ENHANCED_TRACING);

            BrowserFontSize = GetFontSizeFromConfig();

            string libCefProductVersion;
            // The version check runs first, so a mismatched libcef.dll aborts Init with both
            // versions in the exception before CEF is touched.
            if (LibCefIsOk(cefPath, Cef.CefVersion, out libCefProductVersion))
            {
                if (settings.MultiThreadedMessageLoop)
                {
                    // CEF's own multi-threaded loop needs no external pump handler.
                    Cef.Initialize(settings);
                }
                else
                {
                    // Captures the caller's synchronization context, so the handler's timer runs
                    // DoMessageLoopWork on this thread.
                    TaskScheduler uiWorker = TaskScheduler.FromCurrentSynchronizationContext();
                    // The false argument turns off CefSharp's dependency check at initialization.
                    Cef.Initialize(settings, false, (IBrowserProcessHandler)new BrowserProcessHandler(uiWorker));
                }
                Cef.EnableHighDPISupport();
                // After a successful Init, each browser session end in NWBC visits every Chromium
                // cookie with CookieRemover.
                CookieHandler.Instance.BrowserSessionEnded += OnBrowserSessionEnded;
            }
            else
            {
                throw new CefWrongFileVersionException(libCefProductVersion, Cef.CefVersion);
            }
        }

        internal static string DevTools = "devtools:";

        /// <summary>
        /// Checks if the product version of the libcef.dll matches the expected CEF version.
        /// cefBasPath = Without the filename => for something like "c:\cef\libcef.dll" the value for cefBasPath must be => "C:\cef"
        /// cefVersion = "1747.2596.16026.2929"
        /// </summary>
        private static bool LibCefIsOk(string cefBasPath, string cefVersion, out string libcefProductVersion)
        {
            // Returns false when the file is missing, leaving the out value empty, or when its
            // product version string does not equal cefVersion exactly. The version found is still
            // returned for the exception message.
            string libcefPath = Path.Combine(cefBasPath, "libcef.dll");
            libcefProductVersion = "";

            if (File.Exists(libcefPath))
            {
                FileVersionInfo fileVersionInfo = FileVersionInfo.GetVersionInfo(libcefPath);
                libcefProductVersion = fileVersionInfo.ProductVersion;
                if (fileVersionInfo.ProductVersion == cefVersion)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Only bool settings are mapped: true becomes Enabled and false becomes Disabled. For any
        /// other T, the value is read but Default is returned.
        /// </summary>
        public static CefState GetConfigValue<T>(CfgEnums nwbcProperty)
        {
            var value = NwbcConfiguration.Instance.GetChromiumSettingsValue<T>(nwbcProperty);
            if (typeof(T) == typeof(bool))
            {
                bool result = Convert.ToBoolean(value);
                return (result ? CefState.Enabled : CefState.Disabled);
            }

            return CefState.Default;
        }

        private static FontSize GetFontSizeFromConfig()
        {
            FontSize fontSizeFromConfig = FontSize.Default;
            // A missing property leaves Default. Otherwise the ValueId is cast to
            // NwbcCanvasFontSize and its member name is parsed as a FontSize, so the two enums
            // match by name. On a failed parse, TryParse sets the output to the enum's zero value.
            CfgProperty sizeAsUi5Property = NwbcConfiguration.Instance.GetSingleProperty(CfgEnums.NWBC_CANVAS_FONTSIZE);
            if (sizeAsUi5Property != null)
            {
                try
                {
                    Enum.TryParse(((NwbcCanvasFontSize)sizeAsUi5Property.ValueId).ToString(), out fontSizeFromConfig);
                }
                catch (Exception)
                {
                    fontSizeFromConfig = FontSize.Default;
                }
            }
            return fontSizeFromConfig;
        }

        private static void OnBrowserSessionEnded(object sender, EventArgs eventArgs)
        {
            //session ended in NWBC. We have to delete the cookies on Chromium side, too.
            Cef.GetGlobalCookieManager().VisitAllCookies(new CookieRemover());
        }

        /// <summary>
        /// The configured path is used only when it names an existing directory. Otherwise the path
        /// starts as UserProfile\Downloads and is replaced by the Windows known Downloads folder
        /// when that lookup succeeds with a different, non-empty path. Each read queries again;
        /// nothing is cached.
        /// </summary>
        public static string DownloadPath
        {
            get
            {
                string path = NwbcConfiguration.Instance.GetChromiumSettingsValue<string>(CfgEnums.NWBC_CHROMIUM_DOWNLOAD_PATH);
                if (path.IsSet() && Directory.Exists(path))
                {
                    return path;
                }
                else
                {
                    string shellDownloadsPath = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) + @"\Downloads";
                    try
                    {
                        IntPtr knownFolderPointer;
                        int result = Native.SHGetKnownFolderPath(Native.KnownFolder.Downloads, 0, IntPtr.Zero, out knownFolderPointer);
                        // Zero is S_OK. The string allocated by the shell is copied, then freed
                        // with FreeCoTaskMem, as SHGetKnownFolderPath requires.
                        if (result == 0)
                        {
                            string downloadsPath = System.Runtime.InteropServices.Marshal.PtrToStringUni(knownFolderPointer);
                            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(knownFolderPointer);
                            if ((downloadsPath.IsSet()) && (downloadsPath != shellDownloadsPath))
                            {
                                shellDownloadsPath = downloadsPath;
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // Any failure is only logged, and the profile-based path is kept.
                        Log<Chrome>.LogException(e, "Exception when trying to retrieve default download path via Win32 API");
                    }

                    return shellDownloadsPath;
                }
            }
        }


        /// <summary>
        /// Enhanced tracing forces Verbose. Otherwise the four trace levels map one to one, and any
        /// other level leaves CEF logging Disabled, which also skips the stack size setting in
        /// Init.
        /// </summary>
        internal static CefSharp.LogSeverity LogSeverityFromTraceLevel()
        {
            LogSeverity logSeverity = LogSeverity.Disable;

            CefState advLogging = GetConfigValue<bool>(CfgEnums.NWBC_ADV_ENHANCED_TRACING);
            if (advLogging == CefState.Enabled)
            {
                logSeverity = LogSeverity.Verbose;
            } else
            {
                switch (LogInfrastructure.TraceLevel)
                {
                    case TraceLevel.Error:
                        logSeverity = LogSeverity.Error;
                        break;
                    case TraceLevel.Info:
                        logSeverity = LogSeverity.Info;
                        break;
                    case TraceLevel.Warning:
                        logSeverity = LogSeverity.Warning;
                        break;
                    case TraceLevel.Verbose:
                        logSeverity = LogSeverity.Verbose;
                        break;
                }
            }

            return logSeverity;
        }

        internal static bool TraceResponseFilter { get; private set; }
        internal static bool AdvancedTraceActivated { get; private set; }
        internal static int StorageQuotaLimit { get; private set; }

        /// <summary>
        /// Contains the real Chromium cache path.
        /// This path can be different to the one specified in NWBC Admin (-->NWBC_CHROMIUM_CACHE_STORAGE),
        /// if a parallel Chromium session is running. In this case "a_1", "a_2", "a_3", ...  will be appended 
        /// to the path specified in NWBC Admin.
        /// This is done to prevent two Chromium instance are using the same cache folders at the same time.
        /// </summary>
        internal static string CachePath { get; private set; }
        /// <summary>
        /// Unlike the other properties, this one can be set from outside; CurrentFontSizeInPx
        /// follows its current value.
        /// </summary>
        internal static FontSize BrowserFontSize { get; set; }
        internal static FeatureState ForceRendererAccessibility { get; private set; }

        /// <summary>
        /// Value is specified in NWBC Management Console under "Advanced --> CLIENT_LANGUAGE".
        /// If the value is not defined in NWBC Management Console, null is returned.
        /// </summary>
        internal static string CurrentLanguage
        {
            get
            {
                CfgProperty clientLanguageProperty = NwbcConfiguration.Instance.GetSingleProperty(CfgEnums.NWBC_ADV_CLIENT_LANGUAGE);
                if (clientLanguageProperty != null)
                {
                    NwbcClientLanguage NwbcLanguage = (NwbcClientLanguage) clientLanguageProperty.ValueId;
                    // ADAPTIVE uses the current thread's two-letter culture code, for example de
                    // for a German culture. Any other value uses the enum member's name as the
                    // locale text.
                    return NwbcLanguage == NwbcClientLanguage.ADAPTIVE ? System.Threading.Thread.CurrentThread.CurrentCulture.TwoLetterISOLanguageName : NwbcLanguage.ToString();
                }

                return null;
            }
        }


        internal static int CurrentFontSizeInPx
        {
            get
            {
                // A FontSize value not listed below also yields 0.
                int result = 0;
                switch (BrowserFontSize)
                {
                    case FontSize.Default:
                        result = 0;
                        break;
                    case FontSize.Small:
                        result = 9;
                        break;
                    case FontSize.Intermediate:
                        result = 12;
                        break;
                    case FontSize.Large:
                        result = 20;
                        break;
                    case FontSize.ExtraLarge:
                        result = 24;
                        break;
                }

                return result;
            }
        }

        internal static void WriteAdvancedVerboseTrace(string text, int instanceNumber = 0)
        {
            // Written only when the trace level is Verbose and enhanced tracing was on at Init.
            // The thread id and a positive instance number are prefixed, as in "[7] [Instance: 2]
            // text".
            if (LogInfrastructure.TraceLevel == TraceLevel.Verbose && AdvancedTraceActivated)
            {
                string threadNumberText = "[" + System.Threading.Thread.CurrentThread.ManagedThreadId + "] ";

                string instanceText = "";
                if (instanceNumber > 0)
                {
                    instanceText = "[Instance: " + instanceNumber + "] ";
                }
                string message = threadNumberText + instanceText + text;

                Log<Chrome>.Verbose(message);
                ChromiumWebBrowser.WriteToLog(message, 0);
            }
        }

        /// <summary>
        /// Returns the available disk space for the NWBC Service account
        /// of the Chromium cache folder.
        /// </summary>
        /// <param name="cacheFreeDiskSpace"></param>
        /// <returns>true on success</returns>
        public static bool GetFreeBytesOfBrowserCache(out long cacheFreeDiskSpace)
        {
            cacheFreeDiskSpace = 0;
            string pathToStorage = CachePath;

            try
            {
                // CachePath is set only when the local cache is used, so the in-memory case
                // returns false with 0.
                if (string.IsNullOrEmpty(pathToStorage))
                {
                    return false;
                }

                // A trailing backslash is added because GetDiskFreeSpaceEx requires one when the
                // path is a UNC share.
                if (!pathToStorage.EndsWith("\\"))
                {
                    pathToStorage += "\\";
                }

                ulong freeBytesAvailable = 0;
                ulong totalNumberOfBytes = 0;
                ulong totalNumberOfFreeBytes = 0;

                if (Native.GetDiskFreeSpaceEx(pathToStorage, out freeBytesAvailable, out totalNumberOfBytes, out totalNumberOfFreeBytes))
                {
                    // freeBytesAvailable is the space available to the calling account after
                    // quotas, not the total free space of the volume.
                    cacheFreeDiskSpace = (long)freeBytesAvailable;
                    return true;
                }
            }
            catch (Exception e)
            {
                Log<Chrome>.Verbose("Exception occurred when trying to get the free disk space for the chromium cache: " + e.Message);
            }
            return false;
        }
    }
}
