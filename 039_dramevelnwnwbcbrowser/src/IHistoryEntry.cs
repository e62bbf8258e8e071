namespace dramevel.nw.nwbc.browser
{
    /// <summary>One page of a canvas's navigation history, as the back/forward lists show it.</summary>
    public interface IHistoryEntry
    {
        string Title { get; }
        string Url { get; }
        /// <summary>The page's icon as base64 image data (null when there is none).</summary>
        string FavIconBase64 { get; }
        /// <summary>The file the page's icon is kept in (null when there is none).</summary>
        string FavIconPath { get; }
    }
}
