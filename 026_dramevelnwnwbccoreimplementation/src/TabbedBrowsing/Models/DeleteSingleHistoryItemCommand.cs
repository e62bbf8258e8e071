/*
 * Deletes one history entry. The command keeps the view model and item model it was built with and
 * reports itself executable only while active and given a view model. On execution it passes the
 * item's underlying history item to HistoryViewModel.DeleteSingleHistoryItem.
 */
using System;
using System.Windows.Input;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Models
{

    public class DeleteSingleHistoryItemCommand : dramevel.nw.nwbc.core.implementation.MVVM.CommandModel
    {
        private readonly HistoryViewModel _viewModel;
        private readonly HistoryItemModel _itemModel;

        public DeleteSingleHistoryItemCommand(HistoryViewModel viewModel, String description, HistoryItemModel itemModel) : base(description)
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
            // Marking the query handled stops WPF routing it further, so this answer is final.
            e.Handled = true;
        }

        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            _viewModel.DeleteSingleHistoryItem(_itemModel._historyItem);
        }
    }
}
