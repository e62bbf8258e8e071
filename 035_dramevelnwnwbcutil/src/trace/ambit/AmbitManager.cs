namespace dramevel.nw.nwbc.util.trace.ambit
{
    using System;
    using System.Collections.Generic;
    using Microsoft.Win32;

    /// <summary>
    /// Switches the trace of single code ambits on and off. The flags are registry values (True/False) below
    /// <see cref="AMBIT_LOG_FLAGS_KEY"/> of the current user: one per ambit class (its name) and one per
    /// assembly holding ambits ("M:" + assembly name). An ambit is traced unless its own or its module's flag is False.
    /// </summary>
    public class AmbitManager
    {
        public const string AMBIT_LOG_FLAGS_KEY = @"Software\SAP\NWBC\Settings\AmbitLogFlags";

        private const string ALL_AMBITS = "novalue";

        private static Dictionary<string, bool> __flags;

        /// <summary>Writes a True flag for every ambit and module that has none yet.</summary>
        public void EnsureAmbitsCompleteness()
        {
            using (var key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(AMBIT_LOG_FLAGS_KEY))
            {
                foreach (string name in KnownAmbitNames())
                {
                    if (key.GetValue(name) == null)
                    {
                        key.SetValue(name, bool.TrueString);
                    }
                }
            }
            __flags = null;
        }

        /// <summary>Sets the flag of one ambit or module, or of all of them for the name "novalue".</summary>
        public void ControlAmbitLogActivity(bool active, string ambitName)
        {
            using (var key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(AMBIT_LOG_FLAGS_KEY))
            {
                foreach (string name in ambitName == ALL_AMBITS ? key.GetValueNames() : new[] { ambitName })
                {
                    key.SetValue(name, active.ToString());
                }
            }
            __flags = null;
        }

        /// <summary>False when the trace of this ambit class is switched off.</summary>
        public static bool IsLogActive(Type ambit)
        {
            var flags = __flags ?? (__flags = ReadFlags());
            bool active;
            return !(flags.TryGetValue(ambit.Name, out active) && !active)
                   && !(flags.TryGetValue("M:" + ambit.Assembly.GetName().Name, out active) && !active);
        }

        private static Dictionary<string, bool> ReadFlags()
        {
            var flags = new Dictionary<string, bool>();
            try
            {
                using (var key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(AMBIT_LOG_FLAGS_KEY))
                {
                    if (key != null)
                    {
                        foreach (string name in key.GetValueNames())
                        {
                            bool active;
                            if (bool.TryParse(Convert.ToString(key.GetValue(name)), out active))
                            {
                                flags[name] = active;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DebugUtil.IgnoreException(ex, "Ambit log flags not readable");
            }
            return flags;
        }

        private static IEnumerable<string> KnownAmbitNames()
        {
            var names = new List<string>();
            foreach (var assembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                Type[] types;
                try
                {
                    types = assembly.GetTypes();
                }
                catch (System.Reflection.ReflectionTypeLoadException ex)
                {
                    types = ex.Types;
                }
                bool hasAmbits = false;
                foreach (var type in types)
                {
                    if (type != null && !type.IsAbstract && typeof(Ambit).IsAssignableFrom(type) && !names.Contains(type.Name))
                    {
                        names.Add(type.Name);
                        hasAmbits = true;
                    }
                }
                if (hasAmbits)
                {
                    names.Add("M:" + assembly.GetName().Name);
                }
            }
            return names;
        }
    }
}
