/*
 * Creates web browser controls for a requested BrowserType through one shared factory instance, by
 * finding a type that implements IWebBrowserCtrl. The type is looked up first in an in-memory name
 * cache, then in the BrowserPlugins settings section, where earlier scans stored "type|assembly"
 * entries. As a last step, a fixed list of browser assemblies is loaded once and every
 * implementing type is cached. External browser types share one control type and get their
 * executable from settings. If creation fails, it is retried once with BrowserType.Default. The
 * factory also redirects CefSharp assembly loads to a cef folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.util.trace;


namespace dramevel.nw.nwbc.core.implementation.canvas.browser
{
    public partial class BrowserFactory
    {
        private const string SETTINGS_SECTION = "BrowserPlugins";
        private static BrowserFactory _instance;

        public static BrowserFactory Instance
        {
            get
            {
                // Created lazily on first access, so the constructor and its AssemblyResolve
                // subscription run once.
                return _instance ?? (_instance = new BrowserFactory());
            }
        }

        /// <summary>
        /// Keys are lowercased type names or requested browser names, and values are the control
        /// types to instantiate.
        /// </summary>
        private readonly Dictionary<string, Type> _browsers = new Dictionary<string, Type>();

        /// <summary>
        /// Set after the assembly scan, even when every assembly failed to load, so the scan runs
        /// at most once.
        /// </summary>
        private bool _fullScanPerformed;

        private static readonly string[] BrowserAssemblyNames =
            new string[4] { "NwbcBrowserIE", "NwbcBrowserChromium", "NwbcBrowserEdge", "NwbcBrowserExternal" };

        private BrowserFactory()
        {
            AppDomain.CurrentDomain.AssemblyResolve += CurrentDomainOnAssemblyResolve;
        }

        private Assembly CurrentDomainOnAssemblyResolve(Object sender, ResolveEventArgs args)
        {
            // The simple name is taken before the first comma, e.g. "CefSharp.Core,
            // Culture=neutral" becomes CefSharp.Core.dll. It is looked up in the cef subfolder of
            // the application base.
            if (args.Name.StartsWith("CefSharp"))
            {
                string assemblyName = args.Name.Split(new[] { ',' }, 2)[0] + ".dll";
                string path = Path.Combine(AppDomain.CurrentDomain.SetupInformation.ApplicationBase, "cef", assemblyName);
                if (File.Exists(path))
                    return Assembly.LoadFile(path);
            }

            // Returning null leaves resolution to fail as it would without this handler.
            return null;
        }


        /// <summary>
        /// Create a new instance of IWebBrowserCtrl, take into account NWBC config
        /// </summary>
        /// <returns>new IWebBrowserCtrl instance</returns>
        public IWebBrowserCtrl CreateBrowser(BrowserType type)
        {
            IWebBrowserCtrl browser = null;
            
            Type typeToCreate = null;
            try
            {
                // External variants are recognised by the enum name prefix (EXTERNAL_IE_BROWSER) and all use the
                // ExternalWebBrowserCtrl type. The executable passed to its constructor is the
                // BrowserPlugins setting keyed by the lowercased description, or the description
                // itself when that setting is absent.
                if (type.ToString().StartsWith("External", StringComparison.InvariantCultureIgnoreCase))
                {
                    typeToCreate = GetTypeToCreate("ExternalWebBrowserCtrl".ToLowerInvariant());

                    if (typeToCreate != null)
                    {
                        string externalExe = App.SETTINGS.Fetch(ToDescription(type).ToLower(), null, SETTINGS_SECTION);
                        // OptionalParamBinding: the constructor's timeout and user agent mode keep their defaults.
                        browser = Activator.CreateInstance(typeToCreate, BindingFlags.OptionalParamBinding | BindingFlags.Instance | BindingFlags.Public | BindingFlags.CreateInstance,
                                      null, new object[] { externalExe ?? ToDescription(type), App.GlobalUserAgent }, null)
                                  as IWebBrowserCtrl;
                    }
                }
                else
                {
                    typeToCreate = GetTypeToCreate(ToDescription(type).ToLower());
                    if (typeToCreate != null)
                    {
                        browser = Activator.CreateInstance(typeToCreate) as IWebBrowserCtrl;
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are logged only once a type was found. If nothing matched, browser just
                // stays null.
                if (typeToCreate != null)
                {
                    Log<Ambits.Browser>.Warn(ex.Message + "\nSomething is wrong with the browser configuration\nMaybe some missing dlls (chromium redistribution)\n" +
                        "Not able to create an instance of the browser with name: " + type);
                    Log<Ambits.Browser>.Verbose(ex.StackTrace);
                    Log<Ambits.Browser>.Verbose(ex.InnerException?.Message ?? "");
                    Log<Ambits.Browser>.Verbose(ex.InnerException?.StackTrace ?? "");
                }
            }

            // Controls that handle downloads have both download events routed to OnDownload.
            if (browser is IDownloadItemHandler downloads)
            {
                downloads.BeforeDownloadStarted += OnDownload;
                downloads.DownloadItemUpdated += OnDownload;
            }

            // The fallback recursion ends because a Default request is never retried, so a failing
            // Default returns null.
            if (browser == null && type != BrowserType.Default)
            {
                // Make another attempt at creating browser, this time a default one
                Log<Ambits.Browser>.Warn("Falling back to browser control type '" + BrowserType.Default + "'.");
                browser = CreateBrowser(BrowserType.Default);
            }

            return browser;
        }

        private Type GetTypeToCreate(string browserName)
        {
            foreach (var pair in _browsers)
            {
                // This is a substring match, so the first cached key that contains the requested
                // name wins, in dictionary enumeration order.
                if (pair.Key.Contains(browserName)) 
                {
                    return pair.Value;
                }
            }

            // We might have read it from settings earlier
            string storedType = App.SETTINGS.Fetch(browserName, null, SETTINGS_SECTION);
            // Settings entries have the form "FullTypeName|AssemblyName", as written by
            // AddTypesFromAssembly. Any other form is ignored.
            var typeAndDll = storedType?.Split('|');
            if (typeAndDll!=null && typeAndDll.Length == 2)
            {
                try
                {

                    Assembly currentAssembly = Assembly.Load(typeAndDll[1]);
                    Type currentType = currentAssembly?.GetType(typeAndDll[0]);
                    if (currentType != null)
                    {
                        // Cached under the requested name, so later requests skip the settings
                        // lookup.
                        _browsers.Add(browserName, currentType);
                        return currentType;
                    }
                }
                catch 
                {
                    // Continue
                }
            }

            // Scans the assemblies once, then retries the lookup. The flag is set by then, so the
            // retry cannot recurse again.
            if (!_fullScanPerformed)
            {
                LoadAssembliesAndGetTypes();
                return GetTypeToCreate(browserName);
            }
            return null;
        }


        private void LoadAssembliesAndGetTypes()
        {
            // An assembly that fails to load is logged and skipped, and the remaining ones are
            // still tried.
            foreach (string assemblyName in BrowserAssemblyNames)
            {
                try
                {
                    Assembly currentAssembly = Assembly.Load(assemblyName);
                    AddTypesFromAssembly(currentAssembly);
                }
                catch (Exception)
                {
                    Log<Ambits.Browser>.Warn("Could not load assembly" + assemblyName);
                }
            }
            _fullScanPerformed = true;
        }
        private void AddTypesFromAssembly(Assembly assembly)
        {
            if (assembly != null)
            {
                Type[] types = assembly.GetTypes();
                foreach (Type type in types)
                {
                    // Matches types by the interface's full name, and keys them by their
                    // lowercased simple name.
                    if (type.GetInterface(typeof(IWebBrowserCtrl).ToString()) != null)
                    {
                        string browserName = type.Name.ToLower();
                        _browsers.Add(browserName, type);
                        // Persists the type and the assembly display name so a later run can load
                        // the type directly, without scanning.
                        App.SETTINGS.Store(browserName, type.FullName + "|" + assembly.GetName(), SETTINGS_SECTION);
                    }
                }
            }
        }


        /// <summary>
        /// Returns the member's DescriptionAttribute text, or the enum name when it has none.
        /// </summary>
        private string ToDescription(Enum value)
        {
            Type type = value.GetType();
            var memInfo = type.GetMember(value.ToString());

            if (memInfo != null && memInfo.Length > 0)
            {
                var attrs = memInfo[0].GetCustomAttributes(typeof(System.ComponentModel.DescriptionAttribute), false);
                if (attrs != null && attrs.Length > 0)
                    return ((System.ComponentModel.DescriptionAttribute) attrs[0]).Description;
            }

            return value.ToString();
        }
    }
}
