using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using dramevel.nw.nwbc.plugin_api;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.extension_api.plugins
{
    /// <summary>
    /// Finds the extensions (plug-ins) of the shell: public, non-abstract Extension classes with a parameterless
    /// constructor in the assemblies of the plug-in folder. Each extension class is made once and kept.
    /// </summary>
    public class PluginManager
    {
        public const string PLUGIN_FOLDER = "plugins";

        private readonly string _folder;
        private readonly Dictionary<Type, List<Extension>> _extensions = new Dictionary<Type, List<Extension>>();

        public PluginManager(string folder)
        {
            _folder = folder;
        }

        /// <summary>The extensions of type T, all or (pluginName set) only those of the plug-in assembly of that name.</summary>
        public IEnumerable<T> GetExtensions<T>(string pluginName) where T : Extension
        {
            List<Extension> extensions;
            lock (_extensions)
            {
                if (!_extensions.TryGetValue(typeof(T), out extensions))
                {
                    extensions = Load(typeof(T));
                    _extensions.Add(typeof(T), extensions);
                }
            }
            return extensions.Where(e => pluginName == null
                    || string.Equals(e.GetType().Assembly.GetName().Name, pluginName, StringComparison.OrdinalIgnoreCase))
                .Cast<T>().ToList();
        }

        private List<Extension> Load(Type extensionType)
        {
            var result = new List<Extension>();
            if (!Directory.Exists(_folder))
            {
                return result;
            }
            foreach (string file in Directory.GetFiles(_folder, "*.dll"))
            {
                try
                {
                    Assembly assembly = Assembly.LoadFrom(file);
                    foreach (Type type in assembly.GetExportedTypes())
                    {
                        if (extensionType.IsAssignableFrom(type) && !type.IsAbstract && type.GetConstructor(Type.EmptyTypes) != null)
                        {
                            result.Add((Extension)Activator.CreateInstance(type));
                            Log.Debug("Plug-in extension ", type.FullName, " loaded from ", file);
                        }
                    }
                }
                catch (Exception e)
                {
                    // A file that is no assembly or whose extensions fail to load is skipped.
                    Log.Warn("Plug-in ", file, " not loaded: ", e.Message);
                }
            }
            return result;
        }
    }
}
