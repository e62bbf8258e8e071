using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.sapgui_com.implementation
{
    /// <summary>
    /// Creates the GUI scripting host, an outside COM server, by its ProgId. Where COM does not know the
    /// ProgId (no COM under Mono), a class with that ProgId in the program's folder is created instead.
    /// </summary>
    internal static class ScriptingHost
    {
        internal const string ProgId = "Sapgui.ScriptingHost";

        internal static object Create()
        {
            Type type = null;
            try
            {
                type = Type.GetTypeFromProgID(ProgId);
            }
            catch (Exception e)
            {
                Log.Debug("No COM class for ", ProgId, ": ", e.Message);
            }
            type = type ?? FindByProgId(ProgId);
            if (type == null)
            {
                Log.Warn("The GUI scripting host is not installed (", ProgId, ")");
                return null;
            }
            return Activator.CreateInstance(type);
        }

        private static Type FindByProgId(string progId)
        {
            foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies().Where(a => !a.IsDynamic))
            {
                Type type = FindIn(assembly, progId);
                if (type != null)
                {
                    return type;
                }
            }
            string folder = AppDomain.CurrentDomain.BaseDirectory;
            foreach (string file in Directory.GetFiles(folder, "*.dll").OrderByDescending(f => Path.GetFileName(f).IndexOf("Scripting", StringComparison.OrdinalIgnoreCase) >= 0))
            {
                try
                {
                    if (AppDomain.CurrentDomain.GetAssemblies().Any(a => !a.IsDynamic && string.Equals(a.Location, file, StringComparison.OrdinalIgnoreCase)))
                    {
                        continue;
                    }
                    AssemblyName.GetAssemblyName(file);
                    Type type = FindIn(Assembly.LoadFrom(file), progId);
                    if (type != null)
                    {
                        return type;
                    }
                }
                catch (Exception)
                {
                    // not a managed assembly, or one that does not load here
                }
            }
            return null;
        }

        private static Type FindIn(Assembly assembly, string progId)
        {
            Type[] types;
            try
            {
                types = assembly.GetExportedTypes();
            }
            catch (Exception)
            {
                return null;
            }
            return types.FirstOrDefault(t => t.IsClass && !t.IsAbstract &&
                t.GetCustomAttributes(typeof(ProgIdAttribute), false).OfType<ProgIdAttribute>().Any(p => p.Value == progId));
        }
    }
}
