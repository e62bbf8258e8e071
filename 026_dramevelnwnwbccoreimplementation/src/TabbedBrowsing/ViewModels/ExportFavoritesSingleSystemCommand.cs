/*
 * Exports the favorites of a single system from the manage-favorites view. It fetches the app's
 * favorites manager, passes the view model's IncludeWebfavoritesExport flag to
 * ExportSingleSystemFavorites, and reports success or failure back through UpdateStatus.
 */
using System;
using System.Windows.Input;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{

    class ExportFavoritesSingleSystemCommand : dramevel.nw.nwbc.core.implementation.MVVM.CommandModel
    {

        private ManageFavoritesViewModel _viewmodel;

        public ExportFavoritesSingleSystemCommand(String description, ManageFavoritesViewModel viewmodel) : base(description)
        {
            this._viewmodel = viewmodel;
        }

        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            
            // Only IsActive gates this command; there is no other precondition.
            e.CanExecute = IsActive;
            e.Handled = true;
            
        }

        public override async void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {

            try
            {
                var favoritesManager = await TabbedViewModel.GetAppCurrent().GetFavoritesManager();
                if(favoritesManager.ExportSingleSystemFavorites(_viewmodel.IncludeWebfavoritesExport))
                {
                    _viewmodel.UpdateStatus(ManageFavoritesViewModel.StatusStates.ExportSuccess);
                }
                else
                {
                    _viewmodel.UpdateStatus(ManageFavoritesViewModel.StatusStates.ExportError);
                }
            }
            catch (Exception ex)
            {
                // Because OnExecute is async void, no caller can observe an exception escaping it.
                // Catching and logging it here keeps it from reaching the dispatcher, and the
                // status is left unchanged.
                Log.LogException(ex, "Avoided potential AsyncVoid crash");
            }

        }
    }
}
