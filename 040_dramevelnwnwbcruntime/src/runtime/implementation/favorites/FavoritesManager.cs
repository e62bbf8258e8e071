/*
 * Keeps the user's favourites as an in-memory folder tree loaded from an XML file: one root
 * holding a systems folder and a web folder. Every public change (AddFavorite, AddFolder, Move,
 * Remove) edits the tree through Insert and Detach. It then calls Changed, which rewrites the
 * whole file and raises FavoritesChanged. Load rebuilds the tree from the file and falls back to a
 * fresh root when the file is missing, unreadable or has no Folder element. It also re-creates
 * either special folder when it is absent. The static Instance is the manager constructed last.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.runtime.implementation.favorites
{
    /// <summary>
    /// The user's favourites: a tree of folders under one root, with a folder for favourites of the systems'
    /// menus and one for web pages, kept in an XML file.
    /// </summary>
    public partial class FavoritesManager
    {
        /// <summary>
        /// Set by the constructor once Load has finished, so it holds the most recently constructed
        /// manager; GetNode reads favourites through it.
        /// </summary>
        private static FavoritesManager _instance;

        public FavoritesManager(string filePath)
        {
            FilePath = filePath;
            Load();
            // Registered only after Load, so Instance never hands out a manager whose tree and
            // special folders are still unset.
            _instance = this;
        }

        public static string DefaultFilePath => Path.Combine(CfgUtil.UserFolderPath, "Favorites.xml");

        /// <summary>
        /// When no manager exists yet, this builds one on the default path, and its constructor
        /// stores it in _instance, so later calls reuse it.
        /// </summary>
        public static FavoritesManager Instance => _instance ?? new FavoritesManager(DefaultFilePath);

        public string FilePath { get; }

        public Folder RootFavFolder { get; private set; }

        public IFolder SystemSelectionsRoot { get; private set; }

        public IFolder WebFavoritesRoot { get; private set; }

        public event EventHandler FavoritesChanged;

        /// <summary>Adds a favourite of the node to the folder (by default the folder of its kind); null for a node without a URL.</summary>
        public FolderItem AddFavorite(Node node, Folder folder = null)
        {
            // A node without a URL is not stored, and nothing is saved or announced.
            if (node?.Url == null)
            {
                return null;
            }

            string connectionGuid = node.Connection?.LandscapeService?.GUID;
            var item = new FolderItem(new Favorite
            {
                Id = Guid.NewGuid().ToString(),
                NodeId = node.Id,
                Title = node.DisplayName,
                Url = node.Url,
                AppType = node.CanvAppType,
                ConnectionGuid = connectionGuid,
            });
            // Index -1 appends at the end. Without an explicit folder, a node whose connection has
            // no landscape service GUID goes to the web folder, and any other node goes to the
            // systems folder.
            Insert(item, folder ?? (Folder)(connectionGuid == null ? WebFavoritesRoot : SystemSelectionsRoot), -1);
            Changed();
            return item;
        }

        public Folder AddFolder(string name, Folder parent)
        {
            Folder folder = SubFolder(name, parent);
            Changed();
            return folder;
        }

        /// <summary>
        /// Moves an entry into a folder at a position (-1: at the end). The roots do not move, and a folder does not
        /// move into itself or one of its sub-folders.
        /// </summary>
        public bool Move(IFavoriteBaseItem item, Folder target, int index = -1)
        {
            // The three fixed folders stay where Load put them; a null item or target is refused
            // without saving.
            if (item == null || target == null || item == RootFavFolder || item == SystemSelectionsRoot || item == WebFavoritesRoot)
            {
                return false;
            }

            // Walks from the target up through its parents. Meeting the moved item means the
            // target is the item itself or lies inside it, and the move would cut the subtree off
            // from the root. Moving folder A into its child B finds A as B's parent and returns
            // false.
            for (IFolder folder = target; folder != null; folder = folder.Parent)
            {
                if (folder == item)
                {
                    return false;
                }
            }

            // Detaching first means the index counts positions in the target without the item,
            // which matters when it moves within its own folder.
            Detach(item);
            Insert(item, target, index);
            Changed();
            return true;
        }

        public bool Remove(IFavoriteBaseItem item)
        {
            // A parentless item such as the root cannot be removed. A removed folder takes its
            // whole subtree with it, and everything is saved at once.
            if (item == null || item.Parent == null || item == SystemSelectionsRoot || item == WebFavoritesRoot)
            {
                return false;
            }

            Detach(item);
            Changed();
            return true;
        }

        public FolderItem FindFavorite(string favoriteId) => Find(RootFavFolder, favoriteId);

        /// <summary>The node a favourite opens, on its connection when the runtime knows it.</summary>
        public static Node GetNode(string favoriteId)
        {
            // Being static, this looks through Instance, so it uses the most recently constructed
            // manager, or builds one on the default path.
            Favorite favorite = Instance.FindFavorite(favoriteId)?.Favorite;
            if (favorite == null)
            {
                return null;
            }

            // When FederatedRuntime.INSTANCE is null the connection stays null, and the node is
            // still built.
            Connection connection = FederatedRuntime.INSTANCE?.FindConnectionById(favorite.ConnectionGuid);
            // A favourite without a NodeId falls back to its own Id as the node id.
            return new MutableNode(connection, favorite.Title, favorite.NodeId ?? favorite.Id, favorite.Url, favorite.AppType)
            {
                Flags = FilterFlags.ShowFavorites,
            };
        }

        /// <summary>Reads the file again (another process changed it).</summary>
        public Task Reload(bool notify)
        {
            // Replaces the whole tree, so folders and items handed out earlier no longer belong to
            // it.
            Load();
            if (notify)
            {
                FavoritesChanged?.Invoke(this, EventArgs.Empty);
            }

            // Load runs synchronously, so the returned task is already complete.
            return Task.FromResult(0);
        }

        public void Save()
        {
            // Creates the file's folder when missing, so the first save into a fresh user folder
            // does not fail.
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(FilePath)));
            // The root folder is written as the only child of a Favorites element, which is where
            // Load looks for it.
            new XDocument(new XElement("Favorites", ToXml(RootFavFolder))).Save(FilePath);
        }

        private void Changed()
        {
            // Saving before raising the event means listeners that read the file already see the
            // change.
            Save();
            FavoritesChanged?.Invoke(this, EventArgs.Empty);
        }

        private void Load()
        {
            XElement root = null;
            try
            {
                // Only the first Folder child of the document element is read; any read or parse
                // failure is logged and treated like a missing file.
                root = File.Exists(FilePath) ? XDocument.Load(FilePath).Root?.Element("Folder") : null;
            }
            catch (Exception e)
            {
                Log.LogException(e, "Could not read the favourites " + FilePath);
            }

            // A fallback root exists only in memory until the next Save writes it.
            RootFavFolder = root != null ? (Folder)FromXml(root, null) : new Folder { Name = "Favorites", Uuid = Guid.NewGuid().ToString() };
            // Chosen by the IsWebFavorite flag, not by name: the first top-level folder without
            // the flag becomes the systems folder. A new Systems folder is appended only when no
            // such folder exists, and likewise for Web.
            SystemSelectionsRoot = RootFavFolder.Items.OfType<Folder>().FirstOrDefault(f => !f.IsWebFavorite) ??
                                   AddRoot(new Folder { Name = "Systems", Uuid = Guid.NewGuid().ToString() });
            WebFavoritesRoot = RootFavFolder.Items.OfType<Folder>().FirstOrDefault(f => f.IsWebFavorite) ??
                               AddRoot(new Folder { Name = "Web", Uuid = Guid.NewGuid().ToString(), IsWebFavorite = true });
        }

        private Folder AddRoot(Folder folder)
        {
            Insert(folder, RootFavFolder, -1);
            return folder;
        }

        /// <summary>
        /// Sets the item's parent and places it. An index below zero or beyond the count appends,
        /// so index 5 in a folder of three items adds at position 3.
        /// </summary>
        private static void Insert(IFavoriteBaseItem item, Folder folder, int index)
        {
            if (item is Folder f)
            {
                f.InternalParent = folder;
            }
            else if (item is FolderItem i)
            {
                i.InternalParent = folder;
            }

            if (index < 0 || index > folder.Items.Count)
            {
                folder.Items.Add(item);
            }
            else
            {
                folder.Items.Insert(index, item);
            }
        }

        /// <summary>
        /// Only takes the item out of its parent's list; an item without a parent is left as it is.
        /// </summary>
        private static void Detach(IFavoriteBaseItem item) => item.Parent?.Items.Remove(item);

        /// <summary>
        /// Depth-first: a sub-folder is searched fully before the siblings after it, and the first
        /// match in that order wins. Returns null when nothing matches.
        /// </summary>
        private static FolderItem Find(IFolder folder, string favoriteId)
        {
            foreach (IFavoriteBaseItem item in folder.Items)
            {
                FolderItem found = item is IFolder sub ? Find(sub, favoriteId) : item as FolderItem;
                if (found != null && found.FavoriteId == favoriteId)
                {
                    return found;
                }
            }

            return null;
        }

        /// <summary>
        /// A folder's null Name or Uuid is written as an empty string. For a favourite, the item's
        /// Name goes into the Name attribute, which FromXml reads back as Title. NodeId and
        /// Connection are left out when null, because LINQ to XML skips null content.
        /// </summary>
        private static XElement ToXml(IFavoriteBaseItem item)
        {
            if (item is Folder folder)
            {
                return new XElement("Folder",
                    new XAttribute("Name", folder.Name ?? ""),
                    new XAttribute("Uuid", folder.Uuid ?? ""),
                    new XAttribute("Expanded", folder.Expanded),
                    new XAttribute("IsWebFavorite", folder.IsWebFavorite),
                    folder.Items.Select(ToXml));
            }

            Favorite favorite = ((IFolderItem)item).Favorite;
            return new XElement("Favorite",
                new XAttribute("Id", favorite.Id),
                new XAttribute("Name", item.Name ?? ""),
                favorite.NodeId == null ? null : new XAttribute("NodeId", favorite.NodeId),
                new XAttribute("Url", favorite.Url ?? ""),
                new XAttribute("Type", favorite.AppType),
                favorite.ConnectionGuid == null ? null : new XAttribute("Connection", favorite.ConnectionGuid));
        }

        private static IFavoriteBaseItem FromXml(XElement element, Folder parent)
        {
            // Every element not named Folder is read as a favourite.
            if (element.Name == "Folder")
            {
                var folder = new Folder
                {
                    Name = (string)element.Attribute("Name"),
                    Uuid = (string)element.Attribute("Uuid"),
                    Expanded = (bool?)element.Attribute("Expanded") ?? false,
                    IsWebFavorite = (bool?)element.Attribute("IsWebFavorite") ?? false,
                    InternalParent = parent,
                };
                foreach (XElement child in element.Elements())
                {
                    folder.Items.Add(FromXml(child, folder));
                }

                return folder;
            }

            var favorite = new Favorite
            {
                Id = (string)element.Attribute("Id"),
                NodeId = (string)element.Attribute("NodeId"),
                Title = (string)element.Attribute("Name"),
                Url = (string)element.Attribute("Url"),
                AppType = Enum.TryParse((string)element.Attribute("Type"), out CanvasAppType type) ? type : CanvasAppType.None,
                ConnectionGuid = (string)element.Attribute("Connection"),
            };
            return new FolderItem(favorite) { InternalParent = parent };
        }
    }
}
