using System.Collections.ObjectModel;
using System.Linq;
using dramevel.nw.nwbc.browser;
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

        /// <summary>
        /// A download the browser reports: a new one is added to the list and the panel shown; a known one (same id)
        /// takes the new state, keeping a cancel made in the list (the browser reads it back from the item).
        /// </summary>
        internal void OnDownload(BrowserDownloadItem download)
        {
            DownloadItemModel model = DownloadItems.FirstOrDefault(m => m._downloadItem.Id == download.Id);
            if (model == null)
            {
                model = new DownloadItemModel(this, download);
                DownloadItems.Add(model);
                DownloadsVisible = true;
            }

            download.IsCancelled |= model._downloadItem.IsCancelled;
            model._downloadItem = download;
            model.ProgressValue = download.PercentComplete;
            model.DownloadActive = download.IsInProgress && !download.IsCancelled;
            model.DownloadComplete = download.IsComplete;
        }
    }
}
