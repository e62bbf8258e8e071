/*
 * Creates the browser control named by a class description, either from an explicit
 * 'TypeName|AssemblyName' pair or by searching the known browser assemblies for types implementing
 * IWebBrowserCtrl. CreateBrowser tries the pair first, then the name lookup, then falls back once
 * to the IE control name. The factory is a singleton created on first access, and its type table
 * is rebuilt on each lookup.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;

namespace dramevel.nw.nwbc.browser.externalhost
{
    class ExternalBrowserFactory
    {
        /// <summary>
        /// Lower-cased short type names mapped to types implementing IWebBrowserCtrl.
        /// </summary>
        private Dictionary<string, Type> _browsers;
        private static ExternalBrowserFactory _instance;
        private static readonly string[] BrowserAssemblyNames = { "NwbcBrowserIE", "NwbcBrowserEdge" };
        private const string IE_CTRL_CLASSNAME = "IeBrowserCtrl";

        public static ExternalBrowserFactory Instance
        {
            get
            {
                return _instance ?? (_instance = new ExternalBrowserFactory());
            }
        }
        
        private ExternalBrowserFactory()
        {
        }

        public IWebBrowserCtrl CreateBrowser(string classDesc)
        {
            IWebBrowserCtrl browser = null;
            Type browserType = null;
            
            // A pair such as 'Ns.Type|Assembly' names type and assembly; a failed load is ignored
            // and the name lookup below is used instead.
            string[] tmp = classDesc?.Split(new char[] { '|' });
            if (tmp != null && tmp.Length == 2)
            {
                try
                {
                    browserType = Assembly.Load(tmp[1])?.GetType(tmp[0]);
                }
                catch { }
            }

            try
            {
                if (browserType == null)
                {
                    // Lookup is a lower-cased substring match on short type names.
                    browserType = GetTypeToCreate(classDesc.ToLower());
                }

                if (browserType != null)
                {
                    browser = Activator.CreateInstance(browserType) as IWebBrowserCtrl;
                }
            }
            catch (Exception ex)
            {
                // Logged only when a type was found but could not be instantiated.
                if (browserType != null)
                {
                    Log<Ambits.Browser>.Warn(ex.Message + "\nNot able to create an instance of the browser class: " + classDesc);
                }
            }

            if (browser == null)
            {
                // The fallback runs at most once: the recursive call passes IE_CTRL_CLASSNAME,
                // which contains itself, so a second failure returns null.
                if (!(classDesc ?? "").Contains(IE_CTRL_CLASSNAME))
                {
                    Log<Ambits.Browser>.Warn("Falling back to browser control class '" + classDesc + "'.");
                    browser = CreateBrowser(IE_CTRL_CLASSNAME);
                }
            }
            return browser;
        }

        private Type GetTypeToCreate(string browserName)
        {
            LoadAssembliesAndGetTypes();

            // Returns the first key containing the name; with several matches the dictionary's
            // enumeration order decides.
            foreach (KeyValuePair<string, Type> implemenation in _browsers)
            {
                if (implemenation.Key.Contains(browserName))
                {
                    return implemenation.Value;
                }
            }

            return null;
        }

        private void LoadAssembliesAndGetTypes()
        {
            // Cleared and refilled on every lookup.
            _browsers = new Dictionary<string, Type>();

            foreach( string assemblyName in BrowserAssemblyNames )
            {
                // An assembly that fails to load is skipped; the other may still supply types.
                try
                {
                    var assembly = Assembly.Load( assemblyName );
                    AddTypesFromAssembly( assembly );
                }
                catch (Exception)
                { }
            }
        }
        
        private void AddTypesFromAssembly( Assembly assembly )
        {
            if ( assembly != null )
            { 
                foreach (Type type in assembly.GetTypes())
                {
                    if (type.GetInterface(typeof(IWebBrowserCtrl).ToString()) != null)
                    {
                        // A duplicate lower-cased name throws here; the caller's catch then skips
                        // the rest of that assembly.
                        _browsers.Add(type.Name.ToLower(), type);
                    }
                }
            }
        }
    }
}
