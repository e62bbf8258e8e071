/*
 * Imports favorites from the sources chosen in the manage-favorites view. OnExecute first checks
 * FilePath for the system-selections HTML source and BCExportFilePath for the system-related
 * export. It then fetches the favorites manager and prepares target folders: one web-favorites
 * folder under WebFavoritesRoot and, when needed, folders under SystemSelectionsRoot for the
 * easy-access and export sources. Each source is imported in turn into its folder, and failures
 * set ImportError. If success is true after the loop, the sources are cleared and ImportSuccess is
 * shown.
 */
using System;
using System.Linq;
using System.Windows.Input;
using dramevel.nw.nwbc.util.trace;
using System.IO;
using dramevel.nw.nwbc.runtime.implementation.favorites;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.runtime.implementation;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{

    class ImportFavoritesCommand : dramevel.nw.nwbc.core.implementation.MVVM.CommandModel
    {

        private ManageFavoritesViewModel _viewmodel;

        public ImportFavoritesCommand(String description, ManageFavoritesViewModel viewmodel) : base(description)
        {
            this._viewmodel = viewmodel;
        }

        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {

            // At least one chosen source is required; for example, an empty SourcesForImport keeps
            // the command disabled.
            e.CanExecute = IsActive && _viewmodel.SourcesForImport.Count > 0;
            e.Handled = true;

        }

        public override async void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                string fileExtension;
                if (_viewmodel.SourcesForImport.Contains(ImportType.SYSTEM_SELECTIONS_HTML))
                {
                    
                    fileExtension = Path.GetExtension(_viewmodel.FilePath);
                    
                    // Extension checks are exact, case-sensitive string comparisons. a.html
                    // passes, while a.HTML or a.txt sets InvalidPath and aborts before anything is
                    // imported.
                    if (!File.Exists(_viewmodel.FilePath) || (fileExtension != ".htm" && fileExtension != ".html"))
                    {
                        _viewmodel.UpdateStatus(ManageFavoritesViewModel.StatusStates.InvalidPath);
                        return;
                    }
                }
                if (_viewmodel.SourcesForImport.Contains(ImportType.SYSTEM_RELATED_EXPORT_FAVS))
                {
                    fileExtension = Path.GetExtension(_viewmodel.BCExportFilePath);
                    
                    // The export source must be an existing .xml file. As above, a failure stops
                    // the whole import, including other sources.
                    if (!File.Exists(_viewmodel.BCExportFilePath) || fileExtension != ".xml")
                    {
                        _viewmodel.UpdateStatus(ManageFavoritesViewModel.StatusStates.InvalidPath);
                        return;
                    }
                }

                FavoritesManager favoritesManager = await TabbedViewModel.GetAppCurrent().GetFavoritesManager();
                
                // The web-favorites folder is always created. In this method it is added to
                // WebFavoritesRoot.Items only in the multi-source branch; otherwise it is handed
                // to ImportFavorites together with its root.
                Folder webFavoritesImportFolder = new Folder
                {
                    IsWebFavorite = true,
                    Name = _viewmodel.ImportFolderName,
                    Uuid = Guid.NewGuid().ToString(),
                    InternalParent = favoritesManager.WebFavoritesRoot as Folder
                };


                Folder easyAccessImportFolder = null;
                // The easy-access and export folders exist only when their source is chosen, and
                // they sit under SystemSelectionsRoot rather than the web-favorites root.
                if(_viewmodel.SourcesForImport.Contains(ImportType.EASY_ACCESS_MENU_HTML))
                {
                    easyAccessImportFolder = new Folder
                    {
                        // IsWebFavorite is false since Easy Access Menu  are selections from system selections
                        Name = _viewmodel.ImportFolderName,
                        Uuid = Guid.NewGuid().ToString(),
                        InternalParent = favoritesManager.SystemSelectionsRoot as Folder,
                    };
                }
                
                Folder systemRelatedExportFavsImportFolder = null;
                if(_viewmodel.SourcesForImport.Contains(ImportType.SYSTEM_RELATED_EXPORT_FAVS))
                {
                    systemRelatedExportFavsImportFolder = new Folder
                    {
                        // IsWebFavorite is false System selections, even if webfavorites exist in export.
                        Name = _viewmodel.ImportFolderName,
                        Uuid = Guid.NewGuid().ToString(),
                        InternalParent = favoritesManager.SystemSelectionsRoot as Folder
                    };
                }

                // Each successful import sets success to true. The first failing web source in the
                // multi-source branch sets it to false and sets alreadySet, after which later web
                // successes leave it alone; easy-access and export successes can still set it to
                // true. For example, if easy access succeeds, web A fails and then web B succeeds,
                // success ends false.
                bool success = false;
                bool alreadySet = false;
                // Sources are imported one after another; each import is awaited before the next
                // source starts.
                foreach (var source in _viewmodel.SourcesForImport)
                {
                    if(source.Equals(ImportType.EASY_ACCESS_MENU_HTML))
                    {
                        bool success_easyaccess = await favoritesManager.ImportFavorites(source, _viewmodel.SourcePathsDict[source], easyAccessImportFolder, favoritesManager.SystemSelectionsRoot);
                        if (success_easyaccess)
                        {
                            success = true;
                        }
                        else
                        {
                            _viewmodel.UpdateStatus(ManageFavoritesViewModel.StatusStates.ImportError);
                        }
                    }
                    else if (source.Equals(ImportType.SYSTEM_RELATED_EXPORT_FAVS))
                    {
                        // The export source receives both its system-selections folder and the
                        // web-favorites folder, each with its root.
                        bool success_systemRelatedExport = await favoritesManager.ImportFavorites(source, _viewmodel.SourcePathsDict[source], systemRelatedExportFavsImportFolder, favoritesManager.SystemSelectionsRoot, webFavoritesImportFolder, favoritesManager.WebFavoritesRoot);
                        if (success_systemRelatedExport)
                        {
                            success = true;
                        }
                        else
                        {
                            _viewmodel.UpdateStatus(ManageFavoritesViewModel.StatusStates.ImportError);
                        }
                    }
                    else
                    {
                        // if another YYY_HTML is imported with other files, create a folder with that name and import all YYY_HTML favs into it.
                        if (_viewmodel.SourcesForImport.Count > 1) 
                        {
                            // Create a new folder with YYY_HTML name and import
                            if (!favoritesManager.WebFavoritesRoot.Items.Contains(webFavoritesImportFolder))
                                favoritesManager.WebFavoritesRoot.Items.Add(webFavoritesImportFolder);

                            // Count covers every chosen source, so one web source plus the
                            // easy-access source also takes this branch. Each web source gets its
                            // own subfolder, named from SourceNamesDict, inside the shared import
                            // folder. The Contains check above adds that folder to the root only
                            // once.
                            Folder specialFavoriteFolder = new Folder
                            {
                                IsWebFavorite = true,
                                Name = _viewmodel.SourceNamesDict[source],
                                Uuid = Guid.NewGuid().ToString(),
                                InternalParent = webFavoritesImportFolder
                            };

                            bool success_other = await favoritesManager.ImportFavorites(source, _viewmodel.SourcePathsDict[source], specialFavoriteFolder, webFavoritesImportFolder);
                            if(!success_other)
                            {
                                if (!alreadySet)
                                {
                                    alreadySet = true;
                                    success = false;
                                    _viewmodel.UpdateStatus(ManageFavoritesViewModel.StatusStates.ImportError);
                                }
                                
                            }
                            else if (!alreadySet)
                            {
                                success = true;
                            }
                        }
                        else
                        {
                            // import favs into "imported" folder
                            bool success_webfav = await favoritesManager.ImportFavorites(source, _viewmodel.SourcePathsDict[source], webFavoritesImportFolder, favoritesManager.WebFavoritesRoot);
                            if (success_webfav)
                            {
                                success = true;
                            }
                            else
                            {
                                _viewmodel.UpdateStatus(ManageFavoritesViewModel.StatusStates.ImportError);
                            }
                        }       
                    }
                }
                
                if (success)
                {
                    // Sources are cleared only after the whole loop and only on overall success.
                    // ImportSuccess then replaces any ImportError set by an earlier failing
                    // source.
                    _viewmodel.ClearSources();
                    _viewmodel.UpdateStatus(ManageFavoritesViewModel.StatusStates.ImportSuccess);
                }

            }
            catch (Exception ex)
            {
                // An exception from a dictionary lookup or from the favorites manager ends the
                // loop here. It is logged, and no final status is set.
                Log.LogException(ex, "Avoided potential AsyncVoid crash");
            }


        }
    }
}
