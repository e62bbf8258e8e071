/*
 * Fills the favourites tree from bookmark HTML, folders of .url shortcuts, Chromium bookmark JSON
 * or an earlier export, and writes one system's favourites to an export file. ImportFavorites runs
 * on a worker task and picks a reader by source, which fills the given folder. It attaches that
 * folder to the parent root only when the folder got entries, then calls Changed; any exception is
 * logged and yields false. The readers build sub-folders and web favourites through SubFolder and
 * WebFavorite.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Web.Script.Serialization;
using System.Xml.Linq;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.runtime.implementation.favorites
{
    /// <summary>The sources favourites are imported from.</summary>
    public enum ImportType
    {
        /// <summary>A bookmark file (HTML list of links and folders).</summary>
        FileFavorites,
        /// <summary>A folder of Internet shortcut (.url) files.</summary>
        IeFavorites,
        /// <summary>The bookmarks file (JSON) of a Chromium browser.</summary>
        ChromeFavorites,
        /// <summary>
        /// This kind and the two below it, like FileFavorites, have no case of their own in
        /// ImportFavorites and are read as bookmark HTML.
        /// </summary>
        EaFavorites,
        EASY_ACCESS_MENU_HTML,
        SYSTEM_SELECTIONS_HTML,
        /// <summary>A file written by <see cref="FavoritesManager.ExportSingleSystemFavorites"/>.</summary>
        SYSTEM_RELATED_EXPORT_FAVS,
    }

    public partial class FavoritesManager
    {
        /// <summary>The file <see cref="ExportSingleSystemFavorites"/> writes.</summary>
        public static string ExportFilePath => Path.Combine(CfgUtil.UserFolderPath, "FavoritesExport.xml");

        /// <summary>
        /// Imports the favourites of a source into a folder that is added to <paramref name="parentRoot"/> when it got
        /// any; an export file's web favourites go to <paramref name="webFolder"/> (added to <paramref name="webRoot"/>).
        /// False when the source could not be read.
        /// </summary>
        public Task<bool> ImportFavorites(ImportType source, string path, Folder folder, IFolder parentRoot, Folder webFolder = null, IFolder webRoot = null) =>
            Task.Run(() =>
            {
                try
                {
                    switch (source)
                    {
                        case ImportType.IeFavorites:
                            ImportUrlFiles(path, folder);
                            break;
                        case ImportType.ChromeFavorites:
                            ImportChromeBookmarks(File.ReadAllText(path), folder);
                            break;
                        case ImportType.SYSTEM_RELATED_EXPORT_FAVS:
                            // A missing or malformed export file throws here, and the import
                            // returns false.
                            XElement root = XDocument.Load(path).Root;
                            foreach (XElement element in root.Elements("Folder"))
                            {
                                // Each top-level Folder element is rebuilt with no parent. Its
                                // items go into the web folder or the other folder according to
                                // its IsWebFavorite flag, and the rebuilt folder itself is not
                                // kept.
                                var imported = (Folder)FromXml(element, null);
                                Folder target = imported.IsWebFavorite ? webFolder : folder;
                                foreach (IFavoriteBaseItem item in imported.Items.ToList())
                                {
                                    // When no folder was given for that kind, its items are
                                    // dropped.
                                    if (target != null)
                                    {
                                        Insert(item, target, -1);
                                    }
                                }
                            }

                            AttachIfFilled(webFolder, webRoot as Folder);
                            break;
                        default:
                            ImportBookmarkHtml(File.ReadAllText(path), folder);
                            break;
                    }

                    // An empty import still returns true and calls Changed but attaches nothing. A
                    // root that is not a Folder gets nothing attached either.
                    AttachIfFilled(folder, parentRoot as Folder);
                    Changed();
                    return true;
                }
                catch (Exception e)
                {
                    Log.LogException(e, "Could not import the favourites of " + source + " from " + path);
                    return false;
                }
            });

        /// <summary>
        /// Writes the favourites of the active system (and the web favourites, when asked) to <see cref="ExportFilePath"/>.
        /// </summary>
        public bool ExportSingleSystemFavorites(bool includeWebFavorites)
        {
            try
            {
                // With no runtime, no active connection or no landscape service, the guid is null,
                // and the filter then picks entries whose favourite has no ConnectionGuid.
                string guid = FederatedRuntime.INSTANCE?.ActivePrimaryConnection?.LandscapeService?.GUID;
                var system = new Folder { Name = SystemSelectionsRoot.Name, Uuid = Guid.NewGuid().ToString() };
                foreach (FolderItem item in AllItems(SystemSelectionsRoot).Where(i => i.Favorite.ConnectionGuid == guid))
                {
                    // The copy shares the Favorite object and keeps the entry's Name, which may
                    // differ from the favourite's title. Sub-folders are flattened by AllItems
                    // into this one level.
                    system.Items.Add(new FolderItem(item.Favorite) { Name = item.Name });
                }

                var roots = new List<IFavoriteBaseItem> { system };
                if (includeWebFavorites)
                {
                    roots.Add(WebFavoritesRoot);
                }

                Directory.CreateDirectory(Path.GetDirectoryName(ExportFilePath));
                new XDocument(new XElement("Favorites", roots.Select(ToXml))).Save(ExportFilePath);
                return true;
            }
            catch (Exception e)
            {
                Log.LogException(e, "Could not export the favourites");
                return false;
            }
        }

        private static IEnumerable<FolderItem> AllItems(IFolder folder) =>
            folder.Items.SelectMany(i => i is IFolder sub ? AllItems(sub) : new[] { i as FolderItem }).Where(i => i != null);

        private static void AttachIfFilled(Folder folder, Folder root)
        {
            if (folder != null && root != null && folder.Items.Count > 0 && !root.Items.Contains(folder))
            {
                Insert(folder, root, -1);
            }
        }

        /// <summary>
        /// Each call makes a new Id, so importing the same source twice gives duplicate favourites
        /// with different ids.
        /// </summary>
        private static FolderItem WebFavorite(string title, string url) =>
            new FolderItem(new Favorite { Id = Guid.NewGuid().ToString(), Title = title, Url = url, AppType = CanvasAppType.Web });

        private static Folder SubFolder(string name, Folder parent)
        {
            // A sub-folder inherits its parent's web flag and is inserted right away, so it stays
            // in the tree even if nothing lands in it.
            var folder = new Folder { Name = name, Uuid = Guid.NewGuid().ToString(), IsWebFavorite = parent.IsWebFavorite };
            Insert(folder, parent, -1);
            return folder;
        }

        /// <summary>A bookmark file: &lt;H3&gt; opens a folder whose &lt;DL&gt; list ends at &lt;/DL&gt;; &lt;A HREF&gt; is a favourite.</summary>
        private static void ImportBookmarkHtml(string html, Folder folder)
        {
            var folders = new Stack<Folder>();
            Folder current = folder;
            Folder pending = null;
            // Only double-quoted HREF values match. Markup inside a title is kept as text after
            // decoding.
            foreach (Match token in Regex.Matches(html, @"<H3[^>]*>(?<folder>.*?)</H3>|<A\s[^>]*HREF=""(?<url>[^""]*)""[^>]*>(?<title>.*?)</A>|<DL>|</DL>",
                         RegexOptions.IgnoreCase | RegexOptions.Singleline))
            {
                // For example, <H3>Work</H3><DL><A HREF="x">X</A></DL> creates Work under current
                // and keeps it pending. <DL> then pushes current and enters Work, the link goes
                // into Work, and </DL> pops back.
                if (token.Groups["folder"].Success)
                {
                    pending = SubFolder(WebUtility.HtmlDecode(token.Groups["folder"].Value.Trim()), current);
                }
                else if (token.Groups["url"].Success)
                {
                    Insert(WebFavorite(WebUtility.HtmlDecode(token.Groups["title"].Value.Trim()), WebUtility.HtmlDecode(token.Groups["url"].Value)), current, -1);
                }
                else if (token.Value.Equals("<DL>", StringComparison.OrdinalIgnoreCase))
                {
                    folders.Push(current);
                    // A <DL> with no pending H3 stays in the same folder but still pushes, so its
                    // </DL> pops to the right level. A surplus </DL> that meets an empty stack is
                    // ignored.
                    current = pending ?? current;
                    pending = null;
                }
                else if (folders.Count > 0)
                {
                    current = folders.Pop();
                }
            }
        }

        /// <summary>A folder of .url files ([InternetShortcut] URL=...); sub-folders become folders.</summary>
        private static void ImportUrlFiles(string directory, Folder folder)
        {
            // Files and sub-directories are sorted by path, so the import order does not depend on
            // the order Directory returns.
            foreach (string file in Directory.GetFiles(directory, "*.url").OrderBy(f => f))
            {
                // Takes the text after the first trimmed line that starts with URL= in any case,
                // or null when no line does.
                string url = File.ReadAllLines(file).Select(l => l.Trim()).FirstOrDefault(l => l.StartsWith("URL=", StringComparison.OrdinalIgnoreCase))?.Substring(4);
                if (url.IsSet())
                {
                    Insert(WebFavorite(Path.GetFileNameWithoutExtension(file), url), folder, -1);
                }
            }

            foreach (string sub in Directory.GetDirectories(directory).OrderBy(d => d))
            {
                // Each sub-directory becomes a folder even when it holds no shortcuts.
                ImportUrlFiles(sub, SubFolder(Path.GetFileName(sub), folder));
            }
        }

        /// <summary>A Chromium bookmarks file: roots of nodes of type "folder" (with children) or "url".</summary>
        private static void ImportChromeBookmarks(string json, Folder folder)
        {
            // A JSON object without "roots" throws KeyNotFoundException, which is reported as a
            // failed import. JSON that is not an object imports nothing and succeeds.
            var roots = (new JavaScriptSerializer().DeserializeObject(json) as IDictionary<string, object>)?["roots"] as IDictionary<string, object>;
            foreach (object root in roots?.Values ?? Enumerable.Empty<object>())
            {
                // Passing isRoot as true puts each root's children straight into folder, with no
                // sub-folder for the root.
                ImportChromeNode(root as IDictionary<string, object>, folder, true);
            }
        }

        private static void ImportChromeNode(IDictionary<string, object> node, Folder folder, bool isRoot)
        {
            if (node == null)
            {
                return;
            }

            node.TryGetValue("name", out object name);
            // Only a type equal to the string "url" makes a favourite. A missing name or url gives
            // a null title or address.
            if (node.TryGetValue("type", out object type) && "url".Equals(type))
            {
                node.TryGetValue("url", out object url);
                Insert(WebFavorite(name as string, url as string), folder, -1);
                return;
            }

            // Other nodes need a children list, and nodes with neither are skipped. A non-root
            // node with an empty children list still creates its sub-folder.
            if (node.TryGetValue("children", out object children) && children is IEnumerable list)
            {
                Folder target = isRoot ? folder : SubFolder(name as string, folder);
                foreach (object child in list)
                {
                    ImportChromeNode(child as IDictionary<string, object>, target, false);
                }
            }
        }
    }
}
