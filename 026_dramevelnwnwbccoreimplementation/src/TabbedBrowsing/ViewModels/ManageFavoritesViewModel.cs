using dramevel.nw.nwbc.runtime.implementation.favorites;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{
    /// <summary>
    /// The favourites page (import and export; the class of ImportFavoritesViewModel.cs): the export
    /// file of system favourites to import and whether an export includes the web favourites.
    /// </summary>
    public partial class ManageFavoritesViewModel
    {
        private string _bcExportFilePath;

        /// <summary>Path of a file of system related favourites (written by the export) to import.</summary>
        public string BCExportFilePath
        {
            get => _bcExportFilePath;
            set
            {
                _bcExportFilePath = value;
                SourcePathsDict[ImportType.SYSTEM_RELATED_EXPORT_FAVS] = value;
                SendPropertyChanged("BCExportFilePath");
            }
        }

        /// <summary>Whether an export of the favourites of a system also writes the web favourites.</summary>
        public bool IncludeWebfavoritesExport { get; set; }
    }
}
