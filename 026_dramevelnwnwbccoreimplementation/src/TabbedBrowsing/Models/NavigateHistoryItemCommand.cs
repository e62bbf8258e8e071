/*
 * Navigates to a history entry. The command is executable while active and given a view model, and
 * on execution it awaits HistoryViewModel.NavigateHistoryItem with the whole item model it was
 * built for.
 */
using System.Windows.Input;
using System;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Models
{
    public class NavigateHistoryItemCommand : dramevel.nw.nwbc.core.implementation.MVVM.CommandModel
    {
        private readonly HistoryViewModel _viewModel;
        private readonly HistoryItemModel _itemModel;

        public NavigateHistoryItemCommand(HistoryViewModel viewModel, String description, HistoryItemModel itemModel) : base(description)
        {
            _viewModel = viewModel;
            _itemModel = itemModel;
        }

        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            if (this.IsActive && _viewModel != null)
            {
                e.CanExecute = true;
            }
            else
            {
                e.CanExecute = false;
            }
            e.Handled = true;
        }


        /// <summary>
        /// Being async void, OnExecute returns to WPF at the first await, and the navigation
        /// finishes after the command handler has returned.
        /// </summary>
        public override async void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            await _viewModel.NavigateHistoryItem(_itemModel);

        }
    }
}
