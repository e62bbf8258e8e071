/*
 * Routed command that moves a tab to one history entry by awaiting NavigateInHistory on the tabbed
 * view model with the entry it was built for. It reports itself executable only while active and
 * holding a non-null entry.
 */
using System.Windows.Input;
using System;
using System.Windows;

using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing
{
    public class NavigateInHistoryItemCommand : CommandModel
    {
        private readonly HistoryEntryModel _viewModel;
        private readonly TabbedViewModel _tabbedViewModel;
        public NavigateInHistoryItemCommand(HistoryEntryModel viewModel, string description, TabbedViewModel tabbedViewModel) : base(description)
        {
            _viewModel = viewModel;
            _tabbedViewModel = tabbedViewModel;
        }
        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            if (IsActive && _viewModel != null)
            {
                e.CanExecute = true;
            }
            else
            {
                e.CanExecute = false;
            }
            // Marking the query handled stops it from routing further, so this command's answer is
            // the one used.
            e.Handled = true;
        }

        /// <summary>
        /// Being async void, nothing awaits this method, so an exception from the navigation is
        /// caught and logged here instead of escaping to the dispatcher.
        /// </summary>
        public override async void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                FrameworkElement fwElement = sender as FrameworkElement;
                // Set before the await because the routed event has already returned to its caller
                // once the method yields.
                e.Handled = true;
                await _tabbedViewModel.NavigateInHistory(_viewModel);
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Avoided potential AsyncVoid crash");
            }
               
        }
    }
}
