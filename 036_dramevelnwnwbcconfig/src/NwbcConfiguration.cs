using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml.Linq;
using dramevel.nw.nwbc.config.ServiceLandscape;

namespace dramevel.nw.nwbc.config
{
    /// <summary>
    /// The configuration values of the program. They come from two plain XML files,
    /// <c>&lt;Configuration&gt;&lt;Property id="THEME"&gt;value&lt;/Property&gt;...&lt;/Configuration&gt;</c>:
    /// the admin file (a local file or an http(s) URL; its values are final and read-only) and the user file,
    /// which <see cref="Save"/> writes. A property set in neither has the default of its <see cref="CfgEnums"/> id.
    /// </summary>
    public class NwbcConfiguration : ConfigurationObject
    {
        private static readonly object _lock = new object();
        private static NwbcConfiguration _instance;

        private readonly string _userFile;
        private readonly string _adminFile;

        public static NwbcConfiguration Instance
        {
            get
            {
                lock (_lock)
                {
                    return _instance ?? (_instance = new NwbcConfiguration(CfgUtil.GetUserConfigFilePath(), CfgUtil.GetAdminConfigFilePath()));
                }
            }
        }

        public NwbcConfiguration(string userFile, string adminFile)
        {
            _userFile = userFile;
            _adminFile = adminFile;
            GUID = "NwbcConfiguration";
            Load(_adminFile, true);
            Load(_userFile, false);
            // The settings page shows the files in use (an admin file only where there is one, or its URL).
            SetPropertyValue(CfgEnums.USER_CONFIG_FILE_PATH, UserConfigFolderInUse, false);
            SetPropertyValue(CfgEnums.ADMIN_CONFIG_FILE_PATH, AdminConfigFileInUse, false);
        }

        private string UserConfigFolderInUse => Path.GetDirectoryName(_userFile);

        private string AdminConfigFileInUse => File.Exists(_adminFile) || IsUrl(_adminFile) ? _adminFile : null;

        /// <summary>An http(s) URL, as the settings page accepts for the admin file.</summary>
        private static bool IsUrl(string file) => file != null && (file.StartsWith("http:") || file.StartsWith("https:"));

        public string UserConfigFilePath => _userFile;

        public string AdminConfigFilePath => _adminFile;

        public event Action<CfgProperty> PropertyChanged;

        public event Action<LandscapeService> ServiceAdded;

        public event Action<ConfigurationObject> ServiceDeleted;

        public event Action<LandscapeService, string, string> ServiceRenamed;

        internal static void RaisePropertyChanged(CfgProperty property) =>
            (property.CorrespondingConfigurationObject as NwbcConfiguration ?? _instance)?.PropertyChanged?.Invoke(property);

        internal static void RaiseServiceAdded(LandscapeService service) => _instance?.ServiceAdded?.Invoke(service);

        internal static void RaiseServiceDeleted(ConfigurationObject service) => _instance?.ServiceDeleted?.Invoke(service);

        internal static void RaiseServiceRenamed(LandscapeService service, string oldName, string newName) =>
            _instance?.ServiceRenamed?.Invoke(service, oldName, newName);

        private void Load(string file, bool isAdmin)
        {
            if (string.IsNullOrEmpty(file) || !File.Exists(file) && !IsUrl(file))
            {
                return;
            }

            XDocument document;
            try
            {
                document = XDocument.Load(file);
            }
            catch (WebException)
            {
                // A URL that cannot be read (server down, no such file) is left like a missing file.
                return;
            }

            foreach (XElement element in document.Root.Elements("Property"))
            {
                if (!Enum.TryParse((string)element.Attribute("id"), out CfgEnums id))
                {
                    continue;
                }

                CfgProperty property = GetPropertyById(id);
                if (property.IsReadOnly)
                {
                    continue;
                }

                try
                {
                    property.Value = element.Value;
                    property.IsReadOnly = isAdmin;
                }
                catch (Exception e) when (e is FormatException || e is ArgumentException || e is OverflowException)
                {
                    // A value of the wrong type leaves the property at its default.
                }
            }
        }

        public CfgProperty GetSingleProperty(CfgEnums id) => GetPropertyById(id);

        /// <summary>The value of a property; with <paramref name="adminValueOnly"/> only one the admin configuration fixes.</summary>
        public object GetSinglePropertyValue(CfgEnums id, bool adminValueOnly = false)
        {
            CfgProperty property = GetPropertyById(id);
            return adminValueOnly && !property.IsReadOnly ? null : property.Value;
        }

        public T GetSinglePropertyValue<T>(CfgEnums id, bool adminValueOnly = false) =>
            CfgProperty.ConvertTo<T>(GetSinglePropertyValue(id, adminValueOnly));

        public T GetChromiumSettingsValue<T>(CfgEnums id) => GetSinglePropertyValue<T>(id);

        public T GetWebbrowserFeatureValue<T>(CfgEnums id) => GetSinglePropertyValue<T>(id);

        public T GetEdgeSettingsValue<T>(CfgEnums id) => GetSinglePropertyValue<T>(id);

        /// <summary>Sets a value the user may change; returns false for a value the admin configuration fixes.</summary>
        public bool SetSinglePropertyValue(CfgEnums id, object value, bool notify = false) => SetPropertyValue(id, value, notify);

        /// <summary>Takes over a value another process of the program changed (sent as text).</summary>
        public void SetSinglePropValueFromOtherProcess(CfgEnums id, string newValue) => SetPropertyValue(id, newValue, true);

        /// <summary>Checks that the user configuration file can be written.</summary>
        public bool IsConfigFileAccessible(out string errorMessage)
        {
            errorMessage = null;
            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_userFile)));
                using (new FileStream(_userFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite))
                {
                }

                return true;
            }
            catch (Exception e) when (e is IOException || e is UnauthorizedAccessException || e is ArgumentException ||
                                      e is NotSupportedException)
            {
                errorMessage = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Writes the values the user set to the user configuration file (InvalidFileAccessException when it cannot be written);
        /// a user folder or admin file changed on the settings page is the one the next start opens (<see cref="CfgUtil"/>).
        /// </summary>
        public void Save()
        {
            if (!IsConfigFileAccessible(out string error)) throw new InvalidFileAccessException(error);
            string userFolder = GetString(CfgEnums.USER_CONFIG_FILE_PATH), adminFile = GetString(CfgEnums.ADMIN_CONFIG_FILE_PATH);
            if (userFolder != UserConfigFolderInUse || adminFile != AdminConfigFileInUse) CfgUtil.SetConfigFilePaths(userFolder, adminFile);
            List<XElement> properties = Properties
                .Where(p => p.IsSet && !p.IsReadOnly && p.Value != null)
                .Select(p => new XElement("Property", new XAttribute("id", CfgProperty.NameOf(p.PropertyId)), p.ValueAsString))
                .OrderBy(e => (string)e.Attribute("id"), StringComparer.Ordinal)
                .ToList();
            new XDocument(new XElement("Configuration", properties)).Save(_userFile);
        }

        /// <summary>Forgets the loaded configuration; the next <see cref="Instance"/> reads the files again.</summary>
        public static void ResetInstance()
        {
            lock (_lock)
            {
                _instance = null;
            }
        }
    }

    /// <summary>The configuration under its older name.</summary>
    public static class NwbcConfig
    {
        public static NwbcConfiguration INSTANCE => NwbcConfiguration.Instance;
    }
}
