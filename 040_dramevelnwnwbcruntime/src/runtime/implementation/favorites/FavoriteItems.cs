using System.Collections.Generic;
using System.Collections.ObjectModel;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.runtime.implementation.favorites
{
    /// <summary>An entry of the favourites tree: a folder or a favourite.</summary>
    public interface IFavoriteBaseItem
    {
        string Name { get; set; }

        bool IsFolder { get; }

        IFolder Parent { get; }
    }

    public interface IFolder : IFavoriteBaseItem
    {
        IList<IFavoriteBaseItem> Items { get; }

        bool Expanded { get; set; }
    }

    /// <summary>The entry of a favourite in a folder.</summary>
    public interface IFolderItem : IFavoriteBaseItem
    {
        Favorite Favorite { get; }

        string FavoriteId { get; }
    }

    /// <summary>The kinds of application a favourite opens.</summary>
    public static class AppManager
    {
        public enum AppKind
        {
            Unknown,
            HTML,
            SAPGUI,
        }

        public static AppKind KindOf(CanvasAppType type) =>
            model.api.Enums.ToCanvasType(type) == CanvasType.SapGuiCanvas ? AppKind.SAPGUI : AppKind.HTML;
    }

    /// <summary>What a favourite opens: a node of a connection (or a web page when it has none).</summary>
    public class Favorite
    {
        public string Id { get; set; }

        public string NodeId { get; set; }

        public string Title { get; set; }

        public string Url { get; set; }

        public CanvasAppType AppType { get; set; }

        public AppManager.AppKind CanvasAppType => AppManager.KindOf(AppType);

        /// <summary>The GUID of the landscape service of the connection; null for a web favourite.</summary>
        public string ConnectionGuid { get; set; }
    }

    public class Folder : IFolder
    {
        public string Name { get; set; }

        public string Uuid { get; set; }

        public bool IsWebFavorite { get; set; }

        public bool Expanded { get; set; }

        public bool IsFolder => true;

        public Folder InternalParent { get; set; }

        public IFolder Parent => InternalParent;

        public IList<IFavoriteBaseItem> Items { get; } = new ObservableCollection<IFavoriteBaseItem>();

        public override string ToString() => Name;
    }

    public class FolderItem : IFolderItem
    {
        public FolderItem(Favorite favorite)
        {
            Favorite = favorite;
            Name = favorite.Title;
        }

        public string Name { get; set; }

        public bool IsFolder => false;

        public Folder InternalParent { get; set; }

        public IFolder Parent => InternalParent;

        public Favorite Favorite { get; }

        public string FavoriteId => Favorite.Id;

        public override string ToString() => Name;
    }
}
