using System.Collections.ObjectModel;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Models;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{
    /// <summary>The downloads panel of a window: its download items and whether the panel is shown.</summary>
    public class DownloadsViewModel : ViewModel
    {
        private bool _downloadsVisible;

        public ObservableCollection<DownloadItemModel> DownloadItems { get; } = new ObservableCollection<DownloadItemModel>();

        public bool DownloadsVisible
        {
            get => _downloadsVisible;
            set
            {
                _downloadsVisible = value;
                SendPropertyChanged("DownloadsVisible");
            }
        }

        /// <summary>Hides the panel; the items stay.</summary>
        internal void CollapseDownloadsPanel() => DownloadsVisible = false;
    }
}
