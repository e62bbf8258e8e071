/*
 * Backs the favorites import screen by holding the chosen import sources, their display names and
 * paths, and a status message and state for the view. The constructor fills name and path tables
 * keyed by ImportType, creates the import command, and translates all texts. It translates them
 * again each time Translation.Refilled fires, until Deactivate detaches that handler. Four boolean
 * selection properties add or remove their ImportType in SourcesForImport, and FilePath checks a
 * chosen HTML file and records it as the file source's path. UpdateStatus maps a StatusStates
 * value to a ProcessState keyword and a translated message, and each setter raises a property
 * notification through SendPropertyChanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Views;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.runtime.implementation.favorites;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{
    public partial class ManageFavoritesViewModel : ViewModel
    {
        #region Private fields

        /// <summary>
        /// Keyed by ImportType with one entry per source. The IE and Chrome paths are fixed in the
        /// constructor, while the file path is rewritten by the FilePath setter.
        /// </summary>
        private Dictionary<ImportType, string> _sourcePathsDict;
        private string _statusMessage;
        private string _processState;
        private string _filePath;
        private string _sourcesDescription;
        private string _favoritesStorageLocation;
        private string _importFolderName;
        private string _errorMessage;
        private string _invalidPathMessage;
        private string _successMessage;

        private CommandModel _importFavoritesCommand;

        private bool _isActive;
        #endregion

        /// <summary>
        /// Clear is 0, Error 1, Success 2 and InvalidPath 3. Because the four aliases share values
        /// with Error and Success, UpdateStatus handles them through those two cases.
        /// </summary>
        internal enum StatusStates
        {
            Clear,
            Error,
            Success,
            InvalidPath,
            // The import and export commands report through these; they show the error and
            // success messages.
            ImportError = Error,
            ImportSuccess = Success,
            ExportError = Error,
            ExportSuccess = Success
        };

        /// <summary>
        /// Constuctor, setting up data defaults
        /// </summary>
        public ManageFavoritesViewModel()
        {
            //The paths for the sources
            this._sourcePathsDict = new Dictionary<ImportType, string>();

            //The names of the sources
            this.SourceNamesDict = new Dictionary<ImportType, string>();
            this.SourceNamesDict.Add(ImportType.IeFavorites, Translation.Get(NwbcTextID.SH_BROWSER_INTERNETEXPLORER_NAME));
            this.SourceNamesDict.Add(ImportType.ChromeFavorites, Translation.Get(NwbcTextID.SH_BROWSER_GOOGLECHROME_NAME));
            this.SourceNamesDict.Add(ImportType.FileFavorites, Translation.Get(NwbcTextID.SH_IMPORT_FROMFILE_NAME));
            this.SourceNamesDict.Add(ImportType.EaFavorites, Translation.Get(NwbcTextID.SH_EASY_ACCESS_NAME));

            //The actual sources
            string ieFav = Environment.GetFolderPath(Environment.SpecialFolder.Favorites);
            string chromeFav = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\Google\Chrome\User Data\Default";

            this._sourcePathsDict.Add(ImportType.IeFavorites, ieFav);
            this._sourcePathsDict.Add(ImportType.ChromeFavorites, chromeFav);
            // The file and Easy Access sources start with empty paths. The FilePath setter later
            // replaces the file entry.
            this._sourcePathsDict.Add(ImportType.FileFavorites, "");
            this._sourcePathsDict.Add(ImportType.EaFavorites, "");
            
            //Setting up the command to start the import
            this._importFavoritesCommand = new ImportFavoritesCommand(Translation.Get(NwbcTextID.SH_IMPORT_FROM_BROWSER), this);

            // Must run after the command is created, because TranslateTexts casts its Command to
            // RoutedUICommand to set the button text. The later Refilled subscription keeps every
            // text in step with language changes.
            TranslateTexts();
            Translation.Refilled += TranslateTexts;

            this.SourcesForImport = new List<ImportType>();
        }

        /// <summary>
        /// Returns the field itself, so a caller that changes the dictionary changes this view
        /// model's paths.
        /// </summary>
        public Dictionary<ImportType, string> SourcePathsDict { get { return this._sourcePathsDict; } }
        public Dictionary<ImportType, string> SourceNamesDict;
        public string StatusMessage
        {
            get
            {
                return this._statusMessage;
            }
            set
            {
                this._statusMessage = value;
                this.SendPropertyChanged("StatusMessage");
            }
        }

        public string ProcessState
        {
            get
            {
                return this._processState;
            }
            set
            {
                this._processState = value;
                this.SendPropertyChanged("ProcessState");
            }
        }

        /// <summary>
        /// Goes through each selection setter, so each one raises its own change notification.
        /// Whichever setter empties SourcesForImport also resets the status through
        /// UpdateStatus(Clear).
        /// </summary>
        internal void ClearSources()
        {
            this.EasyAccessImportSelected = false;
            this.IeImportSelected = false;
            this.ChromeImportSelected = false;
            this.FileImportSelected = false;
        }

        public string IeName
        {
            // These four names are read live from SourceNamesDict. TranslateTexts rewrites the
            // entries and then raises the matching property names so bindings refresh.
            get { return this.SourceNamesDict[ImportType.IeFavorites]; }
        }

        public string ChromeName
        {
            get { return this.SourceNamesDict[ImportType.ChromeFavorites]; }
        }

        /// <summary>
        /// Despite its name, this shows the display name of the file import source.
        /// </summary>
        public string ExportFileName
        {
            get { return this.SourceNamesDict[ImportType.FileFavorites]; }
        }

        public string EasyAccessName
        {
            get { return this.SourceNamesDict[ImportType.EaFavorites]; }
        }

        public string FilePath
        {
            get
            {
                return _filePath;
            }
            set
            {
                _filePath = value;
                // GetExtension returns the extension with its dot, and the comparison below is
                // case-sensitive. So "fav.html" that exists gives Clear, while "fav.HTML" or a
                // missing file gives InvalidPath. A null path also ends in InvalidPath, because
                // File.Exists returns false for null.
                string extension = System.IO.Path.GetExtension(this._filePath);

                if (!System.IO.File.Exists(this._filePath) || (extension != ".htm" && extension != ".html"))
                {
                    this.UpdateStatus(StatusStates.InvalidPath);
                }
                else
                {
                    this.UpdateStatus(StatusStates.Clear);
                }

                // The path is stored whether or not it passed the check, so readers of
                // SourcePathsDict may get an invalid file path.
                this._sourcePathsDict[ImportType.FileFavorites] = this._filePath;
                SendPropertyChanged("FilePath");
            }
        }
        /// <summary>
        /// Holds the selected sources in the order they were added, and is the only state behind
        /// the four selection properties.
        /// </summary>
        public List<ImportType> SourcesForImport;

        public bool EasyAccessFavoritesAvailable
        {
            get
            {
                // Walks runtime, primary connection, root and favorites menu children. A
                // connection that is not an HttpConnection, any null along the way, or a result
                // that is not a List<Node> all make the lifted comparison below false.
                var runtime = FederatedRuntime.INSTANCE;
                var httpConnection = (runtime.ActivePrimaryConnection as HttpConnection);
                var root = httpConnection?.Root;
                var favoritesMenu = root?.GetFavoritesMenuChildren() as List<Node>;
                return favoritesMenu?.Count > 0;
            }
        }

        public bool IeImportSelected
        {
            get
            {
                // Each selection flag is derived from membership in SourcesForImport rather than
                // stored separately.
                return this.SourcesForImport.Contains(ImportType.IeFavorites);
            }
            set
            {
                if (value)
                {
                    this.SourcesForImport.Add(ImportType.IeFavorites);
                }
                else
                {
                    // Clearing the last remaining selection also resets the status message.
                    // Deselecting while other sources stay selected leaves the status untouched.
                    this.SourcesForImport.Remove(ImportType.IeFavorites);
                    if (this.SourcesForImport.Count == 0)
                        this.UpdateStatus(StatusStates.Clear);
                }
                SendPropertyChanged("IeImportSelected");
            }
        }

        public bool ChromeImportSelected
        {
            get
            {
                return this.SourcesForImport.Contains(ImportType.ChromeFavorites);
            }
            set
            {
                if (value)
                {
                    this.SourcesForImport.Add(ImportType.ChromeFavorites);
                }
                else
                {
                    this.SourcesForImport.Remove(ImportType.ChromeFavorites);
                    if (this.SourcesForImport.Count == 0)
                        this.UpdateStatus(StatusStates.Clear);
                }
                SendPropertyChanged("ChromeImportSelected");
            }
        }

        public bool FileImportSelected
        {
            get
            {
                return this.SourcesForImport.Contains(ImportType.FileFavorites);
            }
            set
            {
                if (value)
                {
                    this.SourcesForImport.Add(ImportType.FileFavorites);
                }
                else
                {
                    this.SourcesForImport.Remove(ImportType.FileFavorites);
                    if (this.SourcesForImport.Count == 0)
                        this.UpdateStatus(StatusStates.Clear);
                }
                SendPropertyChanged("FileImportSelected");
            }
        }

        public bool EasyAccessImportSelected
        {
            get
            {
                return this.SourcesForImport.Contains(ImportType.EaFavorites);
            }
            set
            {
                if (value)
                {
                    this.SourcesForImport.Add(ImportType.EaFavorites);
                }
                else
                {
                    this.SourcesForImport.Remove(ImportType.EaFavorites);
                    if (this.SourcesForImport.Count == 0)
                        this.UpdateStatus(StatusStates.Clear);
                }
                SendPropertyChanged("EasyAccessImportSelected");
            }
        }

        public string FavoritesPathSelectionTooltip { get; set; }

        public string SourcesDescription
        {
            get { return this._sourcesDescription; }
            set
            {
                this._sourcesDescription = value;
                this.SendPropertyChanged("SourcesDescription");
            }
        }

        public string FavoritesStorageDescription
        {
            get { return this._favoritesStorageLocation; }
            set
            {
                this._favoritesStorageLocation = value;
                this.SendPropertyChanged("FavoritesStorageDescription");
            }
        }

        public string ImportFolderName
        {
            get { return this._importFolderName; }
            set
            {
                this._importFolderName = value;
                this.SendPropertyChanged("ImportFolderName");
            }
        }
        
        /// <summary>
        /// ProcessState gets a keyword for the view ("pathinvalid", "error", "success") and
        /// StatusMessage gets the matching text loaded by TranslateTexts. For Clear, only
        /// StatusMessage is emptied and ProcessState keeps its previous value.
        /// </summary>
        internal void UpdateStatus(StatusStates status)
        {
            switch (status)
            {
                case StatusStates.InvalidPath:
                    this.ProcessState = "pathinvalid";
                    this.StatusMessage = _invalidPathMessage;
                    break;
                case StatusStates.Error:
                    this.ProcessState = "error";
                    this.StatusMessage = _errorMessage;
                    break;
                case StatusStates.Success:
                    this.ProcessState = "success";
                    this.StatusMessage = _successMessage;
                    break;
                default:
                    this.StatusMessage = "";
                    break;
            }            
        }

        /// <summary>
        /// Refreshes every translated text: section descriptions, the three status messages, the
        /// four source names, the import button text and the file tooltip. Existing status messages
        /// are not re-sent until the next UpdateStatus call.
        /// </summary>
        private void TranslateTexts()
        {
            SourcesDescription = Translation.Get(NwbcTextID.SH_BROWSER_IMPORT_FROM);
            FavoritesStorageDescription = Translation.Get(NwbcTextID.SH_BROWSER_IMPORT_TO);
            this._errorMessage = Translation.Get(NwbcTextID.SH_FAVORITES_IMPORT_ERROR);
            this._invalidPathMessage = Translation.Get(NwbcTextID.SH_IMPORT_INVALID_PATH);
            this._successMessage = Translation.Get(NwbcTextID.SH_IMPORT_SUCCESS);

            // Indexer assignment overwrites the entries that the constructor added, so repeated
            // refills never fail on duplicate keys.
            this.SourceNamesDict[ImportType.IeFavorites] = Translation.Get(NwbcTextID.SH_BROWSER_INTERNETEXPLORER_NAME);
            this.SourceNamesDict[ImportType.ChromeFavorites] = Translation.Get(NwbcTextID.SH_BROWSER_GOOGLECHROME_NAME);
            this.SourceNamesDict[ImportType.FileFavorites] = Translation.Get(NwbcTextID.SH_IMPORT_FROMFILE_NAME);
            this.SourceNamesDict[ImportType.EaFavorites] = Translation.Get(NwbcTextID.SH_EASY_ACCESS_NAME);
            this.SendPropertyChanged("IeName");
            this.SendPropertyChanged("ChromeName");
            this.SendPropertyChanged("ExportFileName");
            this.SendPropertyChanged("EasyAccessName");

            ((RoutedUICommand)this._importFavoritesCommand.Command).Text = Translation.Get(NwbcTextID.SH_IMPORT_FROM_BROWSER);
            this.FavoritesPathSelectionTooltip = Translation.Get(NwbcTextID.SH_BROWSER_IMPORT_FROM_FILE_DESCRIPTION);        
        }

        #region ViewModel Implementation
        /// <summary>
        /// Command object for the import process button
        /// </summary>
        #region Commands
        public CommandModel ImportFavoritesCommandModel
        {
            get { return this._importFavoritesCommand; }
            private set { this._importFavoritesCommand = value; }
        }
        #endregion

        #region Base Method Implementation
        /// <see cref="ViewModel.DeactivateCommands"/>
        internal override void DeactivateCommands()
        {
            // Delegates to the command model. Deactivate reaches this only through its IsActive
            // guard.
            this.ImportFavoritesCommandModel.Deactivate();
        }

        /// <see cref="ViewModel.ActivateCommands"/>
        internal override void ActivateCommands()
        {
            this.ImportFavoritesCommandModel.Activate();
        }

        /// <summary>
        /// Starts false, so the first Activate on a new instance activates the command, and
        /// repeated Activate or Deactivate calls do nothing.
        /// </summary>
        public bool IsActive
        {
            get { return this._isActive; }
            set { this._isActive = value; }
        }

        public void Deactivate()
        {
            if (this.IsActive)
            {
                this.DeactivateCommands();
                // Detaches the translation handler so refills no longer update this instance after
                // deactivation.
                Translation.Refilled -= this.TranslateTexts;
                this.IsActive = false;
            }
        }

        public void Activate()
        {
            if (!this.IsActive)
            {
                this.ActivateCommands();
                this.IsActive = true;
            }
        }
        #endregion


        #endregion
    }
}
