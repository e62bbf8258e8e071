using dramevel.nw.nwbc.core.implementation.Taskbar;
using dramevel.nw.nwbc.core.implementation.util;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing
{
    /// <summary>The state of a tab that the find bar, the taskbar and the test pages read.</summary>
    public partial class TabModel
    {
        private bool _findVisible;

        /// <summary>Whether the find bar is open in this tab.</summary>
        public bool FindVisible
        {
            get => _findVisible;
            set
            {
                _findVisible = value;
                SendPropertyChanged("FindVisible");
            }
        }

        /// <summary>The text searched last in this tab.</summary>
        public string FindText { get; set; }

        /// <summary>Set until the first search in this tab ran (the next one searches from the start).</summary>
        public bool IsFirstFind { get; set; } = true;

        /// <summary>The match the find bar stands on.</summary>
        public int FindPosition { get; set; }

        /// <summary>The number of matches of the last search.</summary>
        public int FindMatches { get; set; }

        /// <summary>The address the tab shows: its canvas's page, else the URL of its node.</summary>
        public string Url => this.FetchCanvasContainer()?.Canvas?.CurrentUrl ?? NavigationContext?.Node?.Url;

        /// <summary>Whether this tab is the current tab of its window.</summary>
        public bool IsActive => this.FetchViewModel()?.CurrentTab == this;

        /// <summary>The last picture of the tab's canvas the taskbar shows as its thumbnail.</summary>
        internal CompressedBitmap ThumbnailImage { get; } = new CompressedBitmap();
    }
}
