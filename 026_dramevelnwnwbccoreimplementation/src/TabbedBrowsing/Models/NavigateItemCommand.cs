/*
 * Runs navigation for one item on the new tab page. Enablement needs an active command and a view
 * model. Execution filters keyboard input before asking the view model to navigate the item
 * supplied at construction.
 */
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;
using System.Windows;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Models
{
    public class NavigateItemCommand : CommandModel
    {
        private readonly NewTabPageViewModel _viewModel;
        private readonly NavigateItemModel _itemModel;
        public NavigateItemCommand(NewTabPageViewModel viewModel, NavigateItemModel itemModel, string description = "Navigate Recent") : base(description)
        {
            _viewModel = viewModel;
            _itemModel = itemModel;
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

            e.Handled = true;
        }

        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            if (sender is FrameworkElement fe)
            {
                var context = fe.DataContext as NavigateItemModel;
                var param = e.Parameter as EventCommandParameter<object, RoutedEventArgs>;
                // For key-down events, only Space and Return navigate. Any other key is left
                // unhandled so the event keeps routing.
                if (param != null && param.RoutedEvent == Keyboard.KeyDownEvent)
                {
                    if (!Keyboard.IsKeyDown(Key.Space) && !Keyboard.IsKeyDown(Key.Return))
                    {
                        param.EventArgs.Handled = false;
                        return;
                    }
                }

                if (context != null)
                {
                    // A call with no event parameter navigates. The sender's data context only
                    // gates the call, because _itemModel is what gets navigated.
                    if (Keyboard.IsKeyDown(Key.Space) || Keyboard.IsKeyDown(Key.Return) || param == null)
                    {
                        // The async work runs on the UI dispatcher, and OnExecute does not await
                        // the navigation task.
                        App.Current.Dispatcher.Invoke(async () =>
                        {
                            await _viewModel.NavigateItemCommand(_itemModel);
                        });
                    }
                }
            }
        }
    }
}
