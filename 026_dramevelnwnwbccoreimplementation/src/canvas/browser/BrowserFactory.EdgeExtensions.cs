/*
 * Keeps the browser extensions of the Edge control in a file-based store.
 * GetImportableEdgeExtensions scans every manifest.json in the Edge profile's Extensions folder
 * and parses each with ReadManifest. It offers those not yet installed, or newer by
 * CompareVersions. Install and update copy the extension's folder into the user folder through
 * CopyIn. Every change reloads EdgeExtensions.xml, edits the list and rewrites the whole file
 * through Save, so the XML file is the only shared state.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web.Script.Serialization;
using System.Xml.Linq;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.config;

namespace dramevel.nw.nwbc.core.implementation.canvas.browser
{
    /// <summary>
    /// The browser extensions of the Edge control: the unpacked extensions of the user's Edge profile can be installed
    /// (copied into the shell's extension folder); the installed ones, with their enabled and toolbar flags, are listed in
    /// EdgeExtensions.xml in the user folder.
    /// </summary>
    public partial class BrowserFactory
    {
        /// <summary>
        /// CopyIn gives each installed extension a subfolder here named by its id.
        /// </summary>
        internal static string InstalledExtensionsFolder => Path.Combine(CfgUtil.UserFolderPath, "EdgeExtensions");

        internal static string InstalledExtensionsFile => Path.Combine(CfgUtil.UserFolderPath, "EdgeExtensions.xml");

        /// <summary>Where installable extensions are found: the extension folders of the user's Edge profile.</summary>
        internal static string ImportFolder => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Microsoft", "Edge", "User Data", "Default", "Extensions");

        /// <summary>
        /// A missing file gives an empty array. Missing attributes default to HasAction false,
        /// IsEnabled true and IsInToolbar false.
        /// </summary>
        public InstalledEdgeExtensionData[] GetInstalledEdgeExtensions()
        {
            if (!File.Exists(InstalledExtensionsFile))
            {
                return new InstalledEdgeExtensionData[0];
            }
            return XDocument.Load(InstalledExtensionsFile).Root.Elements("Extension").Select(e => new InstalledEdgeExtensionData
            {
                Id = (string)e.Attribute("Id"),
                Name = (string)e.Attribute("Name"),
                Description = (string)e.Attribute("Description"),
                Version = (string)e.Attribute("Version"),
                Path = (string)e.Attribute("Path"),
                IconPath = (string)e.Attribute("IconPath"),
                OptionsPage = (string)e.Attribute("OptionsPage"),
                PopupPage = (string)e.Attribute("PopupPage"),
                HasAction = (bool?)e.Attribute("HasAction") ?? false,
                IsEnabled = (bool?)e.Attribute("IsEnabled") ?? true,
                IsInToolbar = (bool?)e.Attribute("IsInToolbar") ?? false,
            }).ToArray();
        }

        /// <summary>The extensions that can be installed: not installed yet, or newer than the installed version (an update).</summary>
        public EdgeExtensionData[] GetImportableEdgeExtensions()
        {
            var installed = GetInstalledEdgeExtensions();
            var result = new List<EdgeExtensionData>();
            if (!Directory.Exists(ImportFolder))
            {
                return result.ToArray();
            }
            // Every version folder of every extension is searched, so two versions of one id can
            // both appear in the result.
            foreach (string manifest in Directory.GetFiles(ImportFolder, "manifest.json", SearchOption.AllDirectories))
            {
                EdgeExtensionData extension = ReadManifest(manifest);
                if (extension == null)
                {
                    continue;
                }
                // Entries are matched by id only. For example, installed "1.2" against found
                // "1.10": CompareVersions compares 10 with 2 and returns a positive number, so the
                // extension is offered as an update. Equal or lower versions are skipped.
                InstalledEdgeExtensionData same = installed.FirstOrDefault(i => i.Id == extension.Id);
                if (same == null)
                {
                    result.Add(extension);
                }
                else if (CompareVersions(extension.Version, same.Version) > 0)
                {
                    extension.UpdatableExtension = same;
                    result.Add(extension);
                }
            }
            return result.ToArray();
        }

        public void InstallEdgeExtension(EdgeExtensionData extension)
        {
            // Any entry with the same id is dropped, so the new one replaces it at the end of the
            // list. A fresh install starts enabled and not in the toolbar.
            var installed = GetInstalledEdgeExtensions().Where(i => i.Id != extension.Id).ToList();
            installed.Add(CopyIn(extension, new InstalledEdgeExtensionData { IsEnabled = true }));
            Save(installed);
        }

        /// <summary>Replaces the installed version by this newer one; the enabled and toolbar flags stay.</summary>
        public void UpdateEdgeExtension(EdgeExtensionData extension)
        {
            var installed = GetInstalledEdgeExtensions().ToList();
            // Expects UpdatableExtension to be set, as GetImportableEdgeExtensions does for
            // updates. An id no longer in the file falls back to a plain install.
            int index = installed.FindIndex(i => i.Id == extension.UpdatableExtension.Id);
            if (index < 0)
            {
                InstallEdgeExtension(extension);
                return;
            }
            // The updated entry keeps its position in the list.
            installed[index] = CopyIn(extension, new InstalledEdgeExtensionData { IsEnabled = installed[index].IsEnabled, IsInToolbar = installed[index].IsInToolbar });
            Save(installed);
        }

        public void UnInstallEdgeExtension(InstalledEdgeExtensionData extension)
        {
            Save(GetInstalledEdgeExtensions().Where(i => i.Id != extension.Id).ToList());
            // The entry leaves the file first. The folder is deleted only when its path starts
            // with the shell's extension folder (ignoring case), so files elsewhere are left
            // alone.
            if (extension.Path != null && Directory.Exists(extension.Path) && extension.Path.StartsWith(InstalledExtensionsFolder, StringComparison.OrdinalIgnoreCase))
            {
                Directory.Delete(extension.Path, true);
            }
        }

        /// <summary>Stores the extension's enabled flag as the page set it.</summary>
        public void EnableEdgeExtension(InstalledEdgeExtensionData extension)
        {
            SetFlags(extension);
        }

        /// <summary>Stores whether the extension's button shows in the toolbar, as the page set it.</summary>
        public void MoveEdgeExtensionToToolbar(InstalledEdgeExtensionData extension)
        {
            SetFlags(extension);
        }

        /// <summary>
        /// Both flags are copied from the argument to every entry with that id, so enabling and
        /// toolbar moves each store both flags.
        /// </summary>
        private void SetFlags(InstalledEdgeExtensionData extension)
        {
            var installed = GetInstalledEdgeExtensions().ToList();
            foreach (var item in installed.Where(i => i.Id == extension.Id))
            {
                item.IsEnabled = extension.IsEnabled;
                item.IsInToolbar = extension.IsInToolbar;
            }
            Save(installed);
        }

        private static InstalledEdgeExtensionData CopyIn(EdgeExtensionData source, InstalledEdgeExtensionData target)
        {
            // The old folder is removed first so files of a previous version do not linger.
            string folder = Path.Combine(InstalledExtensionsFolder, source.Id);
            if (Directory.Exists(folder))
            {
                Directory.Delete(folder, true);
            }
            foreach (string file in Directory.GetFiles(source.Path, "*", SearchOption.AllDirectories))
            {
                // Each file's path relative to source.Path is rebuilt under the new folder. For
                // example, source ...\abc\1.0 with file ...\abc\1.0\img\a.png is copied to
                // folder\img\a.png.
                string copy = Path.Combine(folder, file.Substring(source.Path.Length).TrimStart('\\', '/'));
                Directory.CreateDirectory(Path.GetDirectoryName(copy));
                File.Copy(file, copy, true);
            }
            target.Id = source.Id;
            target.Name = source.Name;
            target.Description = source.Description;
            target.Version = source.Version;
            target.Path = folder;
            // ReadManifest puts the icon under source.Path, so it is rebased onto the copy the
            // same way.
            target.IconPath = source.IconPath == null ? null : Path.Combine(folder, source.IconPath.Substring(source.Path.Length).TrimStart('\\', '/'));
            target.OptionsPage = source.OptionsPage;
            target.PopupPage = source.PopupPage;
            target.HasAction = source.HasAction;
            return target;
        }

        private static void Save(IEnumerable<InstalledEdgeExtensionData> installed)
        {
            // The user folder may not exist yet on the first save.
            Directory.CreateDirectory(CfgUtil.UserFolderPath);
            // Null Id, Name, Description, Version or Path are written as empty strings and read
            // back as "". Null IconPath, OptionsPage or PopupPage are left out and read back as
            // null. Booleans are written in a form the (bool?) casts parse.
            new XDocument(new XElement("EdgeExtensions", installed.Select(i => new XElement("Extension",
                new XAttribute("Id", i.Id ?? ""), new XAttribute("Name", i.Name ?? ""), new XAttribute("Description", i.Description ?? ""),
                new XAttribute("Version", i.Version ?? ""), new XAttribute("Path", i.Path ?? ""),
                i.IconPath == null ? null : new XAttribute("IconPath", i.IconPath),
                i.OptionsPage == null ? null : new XAttribute("OptionsPage", i.OptionsPage),
                i.PopupPage == null ? null : new XAttribute("PopupPage", i.PopupPage),
                new XAttribute("HasAction", i.HasAction), new XAttribute("IsEnabled", i.IsEnabled), new XAttribute("IsInToolbar", i.IsInToolbar)))))
                .Save(InstalledExtensionsFile);
        }

        /// <summary>
        /// An unpacked extension from its manifest.json; its id is the name of the folder above the version folder
        /// (the profile's layout: Extensions/id/version/manifest.json). Null when the manifest cannot be read.
        /// </summary>
        internal static EdgeExtensionData ReadManifest(string manifestPath)
        {
            Dictionary<string, object> manifest;
            try
            {
                // Any read or JSON error gives null, and the caller skips that manifest.
                manifest = new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(File.ReadAllText(manifestPath));
            }
            catch (Exception)
            {
                return null;
            }
            string folder = Path.GetDirectoryName(manifestPath);
            // "action" is preferred over "browser_action". A value that is not a JSON object gives
            // null, which also makes HasAction false.
            var action = (manifest.TryGetValue("action", out object a) ? a : manifest.TryGetValue("browser_action", out object b) ? b : null) as IDictionary;
            var icons = manifest.TryGetValue("icons", out object i) ? i as Dictionary<string, object> : null;
            // The icon with the largest numeric size key wins, and non-numeric keys count as 0.
            // For example, keys 16 and 128 pick the 128 entry.
            string icon = icons?.OrderByDescending(e => int.TryParse(e.Key, out int size) ? size : 0).Select(e => e.Value as string).FirstOrDefault();
            // A top-level options_page string is used first, else options_ui's page.
            string optionsPage = manifest.TryGetValue("options_page", out object o) ? o as string
                : manifest.TryGetValue("options_ui", out object ui) ? (ui as IDictionary)?["page"] as string : null;
            return new EdgeExtensionData
            {
                Id = Path.GetFileName(Path.GetDirectoryName(folder)),
                Name = manifest.TryGetValue("name", out object n) ? n as string : null,
                Description = manifest.TryGetValue("description", out object d) ? d as string : null,
                Version = manifest.TryGetValue("version", out object v) ? v as string : null,
                Path = folder,
                IconPath = icon == null ? null : Path.Combine(folder, icon),
                OptionsPage = optionsPage,
                PopupPage = action?["default_popup"] as string,
                HasAction = action != null,
            };
        }

        /// <summary>Compares dotted version numbers part by part (a missing part counts as 0).</summary>
        internal static int CompareVersions(string left, string right)
        {
            // Null counts as an empty string, whose single part parses to 0.
            string[] l = (left ?? "").Split('.'), r = (right ?? "").Split('.');
            for (int index = 0; index < Math.Max(l.Length, r.Length); index++)
            {
                // Parts that fail to parse count as 0, so "2beta" counts as 0. For example, "1.2"
                // against "1.2.0" returns 0, and "1.10" against "1.9" returns 1.
                int.TryParse(index < l.Length ? l[index] : "0", out int lp);
                int.TryParse(index < r.Length ? r[index] : "0", out int rp);
                if (lp != rp)
                {
                    return lp.CompareTo(rp);
                }
            }
            return 0;
        }
    }
}
