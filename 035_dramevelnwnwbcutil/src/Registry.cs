namespace dramevel.nw.nwbc.util
{
    using System;
    using Microsoft.Win32;

    /// <summary>
    /// Reads values below one registry root (HKLM, HKCU, ...) by key path. A missing key or value, or a registry
    /// that cannot be read, gives an empty result instead of an exception.
    /// </summary>
    public partial class Registry
    {
        private readonly RegistryKey _root;
        private readonly bool _writable;

        public Registry(RegistryKey root)
            : this(root, false)
        {
        }

        public Registry(RegistryKey root, bool writable)
        {
            _root = root;
            _writable = writable;
        }

        /// <summary>Names of the sub keys of <paramref name="path"/> (empty when the key is missing).</summary>
        public string[] GetSubfolderNames(string path)
        {
            using (var key = Open(path))
            {
                return key == null ? new string[0] : key.GetSubKeyNames();
            }
        }

        /// <summary>A value as string, or null when it is missing.</summary>
        public string GetString(string path, string name)
        {
            object value;
            return TryGetValue(path, name, out value) ? Convert.ToString(value) : null;
        }

        public bool TryGetValue(string path, string name, out object value)
        {
            value = null;
            using (var key = Open(path))
            {
                if (key != null)
                {
                    value = key.GetValue(name);
                }
            }
            return value != null;
        }

        private RegistryKey Open(string path)
        {
            try
            {
                return _root.OpenSubKey(path, _writable);
            }
            catch (Exception ex)
            {
                DebugUtil.IgnoreException(ex, "Registry key not readable: ", path);
                return null;
            }
        }
    }
}
