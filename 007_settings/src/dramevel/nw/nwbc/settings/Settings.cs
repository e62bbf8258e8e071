/*
 * Keeps per-scope key/value settings as small XML documents under the roaming application-data
 * folder, one file per scope. Each scope's file is read lazily by LoadSettings into the
 * loadedSettings cache, and the typed Fetch overloads and Store then work on that in-memory
 * document. Nothing reaches disk until Persist calls SaveSettings, which writes only scopes whose
 * HasBeenChanged flag is set and then clears it. Keys are stored as element names made from a hash
 * of the section text, so lookups need the same hashing on read and write. Window placement and
 * accessibility options are layered on top as ordinary string settings.
 */
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows;
using System.Xml;

namespace dramevel.nw.nwbc.settings
{
    public class Settings
    {
        /// <summary>
        /// Scratch reference reassigned by Fetch, Store, LoadSettings and SaveSettings to the
        /// document of the scope they are working on; it holds no state of its own between calls.
        /// </summary>
        private XmlDocument _xml;
        private string _fileName;

        public const string SaveAll = "SaveAll";

        /// <summary>
        /// Cache of loaded or newly created documents, keyed by the scope as passed in (not
        /// URL-encoded). A scope is absent here until its file has been read or a first Store has
        /// created it.
        /// </summary>
        private Dictionary<string, SettingsModel> loadedSettings = new Dictionary<string, SettingsModel>();
        /// <summary>
        /// Time each scope was last loaded or saved, read back by GetLastUpdateTime.
        /// </summary>
        private Dictionary<string, DateTime> settingsLastUpdateTime = new Dictionary<string, DateTime>();

        /// <summary>
        /// Running this initializer invokes the constructor, which reads the empty-scope file at
        /// once. That file is "&lt;encoded scope&gt;&lt;manifest module name&gt;.settings" in the
        /// settings folder.
        /// </summary>
        public static Settings INSTANCE = new Settings(Assembly.GetExecutingAssembly().ManifestModule.Name, string.Empty);

        /// <summary>
        /// The shared instance under the name some callers use.
        /// </summary>
        public static Settings Instance => INSTANCE;

        public static string ConnectionUsers = "ConnectionUsers.";

        /// <summary>
        /// Named list type for WorkCenterItemSortModel entries; it adds no members.
        /// </summary>
        public class WorkCenterItemSortCollection : List<WorkCenterItemSortModel>
        {
        }
        public class WorkCenterItemSortModel
        {
            public string Value;
            public string Name;
            public bool Hidden;

            public WorkCenterItemSortModel(string value, string name, bool hidden)
            {
                Value = value;
                Name = name;
                Hidden = hidden;
            }
        }

        /// <summary>
        /// One cached scope: its document plus flags that drive saving and lookup.
        /// </summary>
        internal class SettingsModel
        {
            public string Scope;
            public XmlDocument Xml;
            /// <summary>
            /// Set by Store and cleared only after a successful write, so a failed save is tried
            /// again by the next Persist.
            /// </summary>
            public bool HasBeenChanged = false;
            /// <summary>
            /// Set by LoadSettings when any child of the root has the older 33-character name. It
            /// makes Fetch retry a missed key with the Md5 form.
            /// </summary>
            internal bool HasMixedEncoding;

            public SettingsModel(string scope, XmlDocument xml)
            {
                Scope = scope;
                Xml = xml;
            }
        }

        internal AccSettingsC AccSettings { get; set; }

        /// <summary>
        /// Private, so INSTANCE is the only way in. The scope is URL-encoded here, and LoadSettings
        /// encodes it again when it builds the file name.
        /// </summary>
        private Settings(string settingsName, string scope)
        {
            _settingsName = settingsName;

            _folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SAP\\NWBC");

            // url encode scope for jumps.. won't work without this!
            scope = ConvertUtils.UrlEncode(scope);

            LoadSettings(scope);
        }

        public string Fetch(string section)
        {
            return Fetch(section, string.Empty);
        }

        public string Fetch(string section, string defaultValue)
        {
            return Fetch(section, defaultValue, string.Empty);
        }

        /// <summary>
        /// Reads a raw string. A missing scope, document, element or "value" attribute, or any
        /// exception, returns defaultValue. A null scope is treated as the empty scope.
        /// </summary>
        public string Fetch(string section, string defaultValue, string scope)
        {
            try
            {
                scope = scope ?? string.Empty;

                // A scope with no file on disk stays uncached, so every such Fetch checks the disk
                // again and then returns the default.
                LoadSettings(scope);
                var settingsObj = this.loadedSettings.ContainsKey(scope) ? this.loadedSettings[scope] : null;
                if (settingsObj != null)
                    this._xml = settingsObj.Xml;
                else
                    return defaultValue;

                if (this._xml == null)
                    return defaultValue;

                // Keys are looked up by element name "_" plus the Sha512() form of the section,
                // the same form Store writes.
                var node = this._xml.SelectSingleNode("/configuration/_" + section.Sha512());
                if (node == null)
                {
                    // Fix issue for blended content there are two encodings, so we should check the
                    // alternative encoding
                    if (settingsObj.HasMixedEncoding)
                    {
                        node = this._xml.SelectSingleNode("/configuration/_" + section.Md5());
                    }

                    if (node == null)
                        return defaultValue;
                }

                // An element that lacks a "value" attribute falls through to the default rather
                // than returning an empty string.
                if (node.Attributes["value"] != null)
                    return node.Attributes["value"].InnerText.XmlUnescape();
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Failed to fetch setting: " + section);
            }

            return defaultValue;
        }

        public int FetchInteger(string section)
        {
            return FetchInteger(section, 0);
        }

        public int FetchInteger(string section, int defaultValue)
        {
            return FetchInteger(section, defaultValue, string.Empty);
        }

        /// <summary>
        /// The default is passed to Fetch as text, so a missing key comes back as that text and
        /// parses to the same number. For example, FetchInteger("x", 5) with no stored "x" gets "5"
        /// and returns 5. An empty or unparsable stored value also yields the default.
        /// </summary>
        public int FetchInteger(string section, int defaultValue, string scope)
        {
            string value = Fetch(section, defaultValue.ToString(), scope);

            if (value.Length <= 0)
                return defaultValue;

            try
            {
                return Convert.ToInt32(value);
            }
            catch
            {
                return defaultValue;
            }
        }

        public double FetchDouble(string section)
        {
            return FetchDouble(section, 0);
        }

        public double FetchDouble(string section, double defaultValue)
        {
            return FetchDouble(section, defaultValue, string.Empty);
        }

        public double FetchDouble(string section, double defaultValue, string scope)
        {
            string value = Fetch(section, defaultValue.ToString(), scope);

            if (value.Length <= 0)
                return defaultValue;

            try
            {
                return Convert.ToDouble(value);
            }
            catch
            {
                return defaultValue;
            }
        }

        public T FetchEnum<T>(string section, T defaultValue)
        {
            return this.FetchEnum(section, defaultValue, string.Empty);
        }

        /// <summary>
        /// Enum.Parse takes either a member name or a numeric string. Text that matches neither
        /// throws, and the catch returns the default.
        /// </summary>
        public T FetchEnum<T>(string section, T defaultValue, string scope)
        {
            try
            {
                string value = Fetch(section, defaultValue.ToString(), scope);

                if (value.Length <= 0)
                    return defaultValue;

                return (T)Enum.Parse(typeof(T), value);
            }
            catch
            {
                return defaultValue;
            }
        }

        public bool FetchBoolean(string section)
        {
            return FetchBoolean(section, false);
        }

        public bool FetchBoolean(string section, bool defaultValue)
        {
            return FetchBoolean(section, defaultValue, string.Empty);
        }

        /// <summary>
        /// bool.Parse accepts only "True" or "False", ignoring case and surrounding spaces.
        /// Anything else, such as "1", returns the default.
        /// </summary>
        public bool FetchBoolean(string section, bool defaultValue, string scope)
        {
            string value = Fetch(section, defaultValue.ToString(), scope);

            if (value.Length <= 0)
                return defaultValue;

            try
            {
                return bool.Parse(value);
            }
            catch
            {
                return defaultValue;
            }
        }

        public void Store(string section, string value)
        {
            Store(section, value, string.Empty);
        }

        /// <summary>
        /// Changes only the in-memory document and marks it changed; call Persist to write it. A
        /// section that fails IsSet() is ignored, and errors are logged, not thrown.
        /// </summary>
        public void Store(string section, string value, string scope)
        {
            if (!section.IsSet()) return;
            try
            {
                scope = scope ?? string.Empty;

                XmlNode node;

                // Hashing the section gives the element name, so any section text works as a key
                // regardless of XML name rules.
                string newSection = section.Sha512();

                value = value.XmlEscape();

                LoadSettings(scope);
                var settingsObj = this.loadedSettings.ContainsKey(scope) ? this.loadedSettings[scope] : null;

                // If the scope has no file, a new document with an empty <configuration> root is
                // created and cached, so the append below always finds a root.
                if (settingsObj != null)
                    this._xml = settingsObj.Xml;
                else
                {
                    this._xml = new XmlDocument();
                    settingsObj = new SettingsModel(scope, this._xml);
                    lock (loadedSettings)
                    {
                        this.loadedSettings[scope] = settingsObj;
                    }

                    XmlNode root = this._xml.CreateElement("configuration");
                    this._xml.AppendChild(root);
                }

                node = this._xml.SelectSingleNode("/configuration/_" + newSection);
                if (node == null)
                {
                    // A new element carries both "value" and "name" attributes. The lines below
                    // then overwrite them, so new and existing elements end up the same.
                    node = this._xml.CreateElement("_" + newSection);

                    XmlAttribute attribute = this._xml.CreateAttribute("value");
                    attribute.InnerText = value;
                    node.Attributes.Append(attribute);

                    attribute = this._xml.CreateAttribute("name");
                    attribute.InnerText = section.XmlEscape();
                    node.Attributes.Append(attribute);

                    XmlNode root = this._xml.SelectSingleNode("/configuration");
                    root.AppendChild(node);
                }

                // The escaped value replaces the old one. An existing element without a "value"
                // attribute is left unchanged, yet the scope is still marked changed.
                if (node.Attributes["value"] != null)
                {
                    node.Attributes["value"].InnerText = value;
                }

                if (node.Attributes["name"] != null)
                {
                    node.Attributes["name"].InnerText = section;  // NOTE the decoded version for debugging purposes
                }

                settingsObj.HasBeenChanged = true;
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Failed to store setting: " + section + "=" + value);
            }
        }

        public void Persist()
        {
            Persist(null);
        }

        /// <summary>
        /// A null or empty scope, or the literal SaveAll, writes every changed cached scope. Any
        /// other scope is saved alone and its update time recorded here even if SaveSettings wrote
        /// nothing.
        /// </summary>
        public void Persist(string scope)
        {
            try
            {
                if (!scope.IsSet())
                    scope = SaveAll;

                if (scope == SaveAll)
                {
                    lock (loadedSettings)
                    {
                        foreach (SettingsModel model in loadedSettings.Values)
                        {
                            if (model.HasBeenChanged)
                            {
                                SaveSettings(model.Scope);
                            }
                        }
                    }
                }

                else
                {
                    SaveSettings(scope);

                    if (settingsLastUpdateTime.ContainsKey(scope))
                        settingsLastUpdateTime.Remove(scope);
                    settingsLastUpdateTime.Add(scope, DateTime.Now);
                }
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Failed to persist settings.");
            }
        }

        private string _settingsName;
        private string _folder;
        /// <summary>
        /// Loads a scope only once. After that the cached document wins over later changes to the
        /// file, until DeleteSettingsInCache drops it.
        /// </summary>
        private void LoadSettings(string scope)
        {
            if (!this.loadedSettings.ContainsKey(scope))
            {
                scope = scope ?? string.Empty;

                // url encode scope for jumps.. won't work without this!
                string urlEncodedScope = ConvertUtils.UrlEncode(scope);

                // The file name is the URL-encoded scope followed by the settings name and
                // ".settings".
                this._fileName = Path.Combine(this._folder, urlEncodedScope + this._settingsName + ".settings");
                try
                {
                    if (File.Exists(this._fileName))
                    {
                        using (new Footprint())
                        {
                            StreamReader reader = new StreamReader(new FileStream(this._fileName, FileMode.Open));

                            this._xml = new XmlDocument();
                            this._xml.Load(reader);

                            reader.Close();

                            SettingsModel settingsObj = new SettingsModel(scope, this._xml);
                            lock (loadedSettings)
                            {
                                this.loadedSettings[scope] = settingsObj;
                            }

                            if (settingsLastUpdateTime.ContainsKey(scope))
                                settingsLastUpdateTime.Remove(scope);
                            settingsLastUpdateTime.Add(scope, DateTime.Now);

                            // A document counts as mixed if any root child has a 33-character name
                            // starting with "_", the older naming. One such element is enough, so
                            // the loop stops at the first match.
                            lock (loadedSettings)
                            {
                                // Check if root nodes use the older encoding (32 characters + _ sign at the beginning).
                                // If there is at least one we consider that this configuration is using both encoding styles and a deep examination will 
                                // be required.
                                var rootNode = loadedSettings[scope]?.Xml?.SelectSingleNode("/configuration");
                                var nodeList = rootNode != null ? rootNode.ChildNodes : null;
                                if (nodeList != null)
                                    foreach (var node in nodeList)
                                    {
                                        if (node is XmlNode xmlNode
                                            && xmlNode.Name.Length == 33
                                            && xmlNode.Name.StartsWith("_"))
                                        {
                                            loadedSettings[scope].HasMixedEncoding = true;
                                            break;
                                        }
                                    }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A file that cannot be read or parsed is logged and left uncached, so Fetch
                    // returns defaults and a later Store starts a fresh document that replaces the
                    // file when saved.
                    Log.LogException(ex, "Failed to load settings");
                }
            }
        }

        /// <summary>
        /// Deletes the scope's file and, unless deleteCache is false, its cached document and
        /// update time. Returns false only if an exception was thrown; a missing file still counts
        /// as success.
        /// </summary>
        public bool DeleteSettings(string scope, bool deleteCache = true)
        {
            // url encode scope for jumps.. won't work without this!
            string urlEncodedScope = ConvertUtils.UrlEncode(scope);

            string fileName = Path.Combine(this._folder, urlEncodedScope + this._settingsName + ".settings");
            try
            {
                if (File.Exists(fileName))
                    File.Delete(fileName);

                if (deleteCache)
                    DeleteSettingsInCache(scope);
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Failed to delete settings.");

                return false;
            }

            return true;
        }

        /// <summary>
        /// Only forgets the in-memory copy. Unsaved changes for the scope are lost, and the next
        /// access reloads from disk.
        /// </summary>
        public void DeleteSettingsInCache(string scope)
        {
            if (this.loadedSettings.ContainsKey(scope))
                this.loadedSettings.Remove(scope);

            if (settingsLastUpdateTime.ContainsKey(scope))
                settingsLastUpdateTime.Remove(scope);
        }

        /// <summary>
        /// Writes one scope only if it is cached and HasBeenChanged; otherwise returns without
        /// touching the file. FileMode.Create truncates any existing file, so the whole document
        /// replaces it.
        /// </summary>
        private void SaveSettings(string scope)
        {
            using (new Footprint())
            {
                scope = scope ?? string.Empty;
                SettingsModel settingsObj = this.loadedSettings.ContainsKey(scope) ? this.loadedSettings[scope] : null;

                // url encode scope for jumps.. won't work without this!
                scope = ConvertUtils.UrlEncode(scope);

                _fileName = Path.Combine(_folder, scope + this._settingsName + ".settings");
                if (settingsObj != null && settingsObj.HasBeenChanged)
                {
                    this._xml = settingsObj.Xml;
                }
                else
                    return;

                if (this._xml == null)
                    return;

                StreamWriter writer = null;

                try
                {
                    // The settings folder may not exist yet on a fresh profile.
                    Directory.CreateDirectory(_folder);
                    writer = new StreamWriter(new FileStream(this._fileName, FileMode.Create));

                    this._xml.Save(writer);

                    writer.Flush();
                    writer.Close();

                    // Clearing writer marks the close as done, so the finally block only closes a
                    // writer left open by an exception.
                    writer = null;

                    settingsObj.HasBeenChanged = false;

                    // Here the time is recorded under the URL-encoded scope, whereas LoadSettings
                    // and Persist use the scope as passed.
                    if (settingsLastUpdateTime.ContainsKey(scope))
                        settingsLastUpdateTime.Remove(scope);
                    settingsLastUpdateTime.Add(scope, DateTime.Now);
                }
                catch (Exception ex)
                {
                    Log.LogException(ex, "Failed to save settings.");
                }
                finally
                {
                    if (writer != null)
                    {
                        writer.Flush();
                        writer.Close();
                    }
                }
            }
        }

        private const string WINDOW_STATE = "_WindowState";
        private const char SEPARATOR = '~';

        /// <summary>
        /// Rebuilds saved window placement for an identifier. Returns null when the identifier
        /// fails IsSet(), no state was stored, the state or bounds fail to parse, or the height or
        /// width is infinite.
        /// </summary>
        internal WindowRestoreState GetRestoreState(string identifier)
        {
            using (Footprint method = new Footprint(null, "identifier=", identifier))
            {
                if (!identifier.IsSet())
                {
                    method.SetResult("(null) - identifier is missing or remote session");

                    return null;
                }

                WindowRestoreState restoreState = new WindowRestoreState();

                string windowState = Fetch(identifier + WINDOW_STATE);

                WindowState state;
                if (windowState.Length > 0)
                {
                    try
                    {
                        state = (WindowState)Convert.ToInt32(windowState);
                    }
                    catch (Exception ex)
                    {
                        Log.LogException(ex, "Failed to convert stored window state: " + windowState);
                        method.SetResult("(null) - Failed to convert stored window state: " + windowState);

                        return null;
                    }
                }
                else
                {
                    method.SetResult("(null) - no persisted window state.");

                    return null;
                }

                // A window is never restored minimized; a stored Minimized becomes Normal.
                if (state == WindowState.Minimized)
                    state = WindowState.Normal;

                restoreState.windowState = state;

                // Bounds are stored under the bare identifier as "top~left~width~height". For
                // example "100~200~800~600" gives top 100, left 200, width 800, height 600. Fewer
                // than four parts throws, and the catch returns null. No stored bounds leaves all
                // four at zero but still returns the state.
                string bounds = Fetch(identifier);
                if (bounds.Length > 0)
                {
                    string[] splitted = bounds.Split(SEPARATOR);

                    try
                    {
                        restoreState.top = Convert.ToDouble(splitted[0]);
                        restoreState.left = Convert.ToDouble(splitted[1]);
                        restoreState.width = Convert.ToDouble(splitted[2]);
                        restoreState.height = Convert.ToDouble(splitted[3]);

                        if (double.IsInfinity(restoreState.height) || double.IsInfinity(restoreState.width))
                            return null;
                    }
                    catch (Exception ex)
                    {
                        Log.LogException(ex, "Failed to convert stored window bounds: " + bounds);
                        method.SetResult("(null) - Failed to convert stored window bounds: " + bounds);

                        return null;
                    }
                }

                method.SetResult(restoreState);

                return restoreState;
            }
        }

        /// <summary>
        /// Immutable wrapper over a Rect exposing its edges and size.
        /// </summary>
        public class Bounds
        {
            /// <summary>
            /// Sentinel compared by reference in ToString. Another Bounds built from an empty Rect
            /// is not equal to it and prints as numbers.
            /// </summary>
            public static readonly Bounds MAXIMIZED = new Bounds(new Rect());
            private readonly Rect _rect;

            public double _left
            {
                get { return _rect.Left; }
            }

            public double _top
            {
                get { return _rect.Top; }
            }

            public double _width
            {
                get { return _rect.Width; }
            }

            public double _height
            {
                get { return _rect.Height; }
            }

            public Bounds(Rect rect)
            {
                this._rect = rect;
            }

            public override string ToString()
            {
                if (this == MAXIMIZED)
                    return "MAXIMIZED";
                return "[" + _left + "/" + _top + "] (" + _width + "x" + _height + ")";
            }
        }

        /// <summary>
        /// Stores the window state as its integer value and the restore bounds in the format
        /// GetRestoreState parses. Only Store is called, so Persist is needed to write them.
        /// </summary>
        public void StoreWindowSettings(Window window, string identifier, double scaleFactor = 1)
        {
            using (new Footprint())
            {
                if (!identifier.IsSet())
                    return;

                Store(identifier + WINDOW_STATE, ((int)window.WindowState).ToString());

                // RestoreBounds keeps the normal-size rectangle even while the window is
                // maximized, so a later restore gets a usable size.
                Rect bounds = window.RestoreBounds;
                // Only top and left are multiplied by scaleFactor; width and height are stored as
                // is. For example, top 100.4 at scale 1.5 gives 150.6, which Convert.ToInt32
                // rounds to 151.
                var boundString = Convert.ToInt32(bounds.Top * scaleFactor) + SEPARATOR.ToString() + Convert.ToInt32(bounds.Left * scaleFactor) + SEPARATOR + Convert.ToInt32(bounds.Width) + SEPARATOR + Convert.ToInt32(bounds.Height);
                Store(identifier, boundString);
            }
        }

        /// <summary>
        /// Reads the file's timestamp from disk. The path is built from the scope as passed, with
        /// no URL encoding. Returns null when no such file exists.
        /// </summary>
        public DateTime? GetLastWriteTime(string scope)
        {
            var fileName = Path.Combine(_folder, scope + this._settingsName + ".settings");
            if (File.Exists(fileName))
                return File.GetLastWriteTime(fileName);

            return null;
        }

        /// <summary>
        /// Returns the in-memory time recorded at the last load or save of this key, or null if
        /// there is none.
        /// </summary>
        public DateTime? GetLastUpdateTime(string scope)
        {
            DateTime time;

            if (settingsLastUpdateTime.TryGetValue(scope, out time))
                return time;

            return null;
        }
    }

    /// <summary>
    /// Window placement read back by GetRestoreState; Rect converts to and from the four separate
    /// fields.
    /// </summary>
    internal class WindowRestoreState
    {
        internal double left;
        internal double top;
        internal double width;
        internal double height;
        internal WindowState windowState;

        public Rect Rect
        {
            get
            {
                return new Rect(left, top, width, height);
            }
            set
            {
                left = value.Left;
                top = value.Top;
                width = value.Width;
                height = value.Height;
            }
        }

        /// <summary>
        /// Casting to int drops fractions, so this text is only for display.
        /// </summary>
        public override string ToString()
        {
            return string.Format(
                "{0}/{1} {2}x{3} ({4})",
                (int)left,
                (int)top,
                (int)width,
                (int)height,
                windowState);
        }
    }

    /// <summary>
    /// Class form of AccSettings, copied field by field in both directions.
    /// </summary>
    internal class AccSettingsC
    {
        public bool IsRtl;
        public bool IsAccMode;
        public bool IsAnimatedFocusOn;
        public string Theme;
        public double FontSize;
        public double OpticalZoom;
        public string BrandingImageFileLocation;

        /// <summary>
        /// AccSettings is a struct, so the result is an independent copy; changing it does not
        /// affect this object.
        /// </summary>
        public AccSettings ConvertToAccSettings()
        {
            AccSettings accs = new AccSettings();
            accs.IsAccMode = this.IsAccMode;
            accs.IsRtl = this.IsRtl;
            accs.IsAnimatedFocusOn = this.IsAnimatedFocusOn;
            accs.FontSize = this.FontSize;
            accs.Theme = this.Theme;
            accs.OpticalZoom = this.OpticalZoom;
            accs.BrandingImageFileLocation = this.BrandingImageFileLocation;

            return accs;
        }

        /// <summary>
        /// Builds a new instance from the struct's fields. String fields refer to the same string
        /// objects.
        /// </summary>
        public static AccSettingsC ConvertToAccSettingC(AccSettings accs)
        {
            AccSettingsC settingsModel = new AccSettingsC();
            settingsModel.IsAccMode = accs.IsAccMode;
            settingsModel.IsAnimatedFocusOn = accs.IsAnimatedFocusOn;
            settingsModel.IsRtl = accs.IsRtl;
            settingsModel.FontSize = accs.FontSize;
            settingsModel.Theme = accs.Theme;
            settingsModel.OpticalZoom = accs.OpticalZoom;
            settingsModel.BrandingImageFileLocation = accs.BrandingImageFileLocation;

            return settingsModel;
        }
    }

    public struct AccSettings
    {
        public bool IsRtl;
        public bool IsAccMode;
        public bool IsAnimatedFocusOn;
        public string Theme;
        public double FontSize;
        public double OpticalZoom;
        public string BrandingImageFileLocation;
    }
}
