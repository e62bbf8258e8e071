/*
 * Builds the settings window around a dialog view model. The constructor sizes the window, sets
 * its owner, and merges the page templates. It then replaces the canvas content with the view
 * model and adds a button for each command the model provides. Page commands and the close command
 * are activated at construction and deactivated when the window closes.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog
{
    /// <summary>
    /// The settings dialog: one page view model (personalize, connections, search providers, side
    /// panels ...) shown with its OK, Apply and Cancel buttons. The page's commands close the
    /// dialog; closing it otherwise (window button, Escape) goes through
    /// <see cref="OnOptionsDialogCloseClicked"/>.
    /// </summary>
    public class OptionsDialog : PopupWindow
    {
        private readonly OptionsDialogViewModel _viewModel;
        private readonly CloseWindowCommandModel _closeCommand;

        internal OptionsDialog(OptionsDialogViewModel viewModel, int width, int height)
        {
            _viewModel = viewModel;
            DataContext = viewModel;
            SizeToContent = SizeToContent.Manual;
            Width = width;
            Height = height;
            Owner = CanvasWindow.LastUsedCanvasWindow;
            Resources.MergedDictionaries.Add(new ViewDataTemplates.SettingsPages());

            // Clears the inherited canvas content so that only the page view remains.
            _canvas.Children.Clear();
            _canvas.Children.Add(new ContentControl { Content = viewModel, Focusable = false, Margin = new Thickness(6) });
            // OK is the only default button, so Enter runs it; a missing command model adds no
            // button.
            AddCommandButton(viewModel.OkCommandModel, true);
            AddCommandButton(viewModel.ApplyCommandModel, false);
            AddCommandButton(viewModel.CancelCommandModel, false);

            _closeCommand = new CloseWindowCommandModel(this, Translation.Get(NwbcTextID.SH_WINDOW_CLOSE));
            ((RoutedUICommand)_closeCommand.Command).InputGestures.Add(new KeyGesture(Key.Escape));
            CreateCommandBinding.SetCommand(this, _closeCommand);
            _closeCommand.Activate();

            // Texts are translated before the title is read, so the title shows the current
            // language.
            viewModel.TranslateTexts();
            SetTitle(viewModel.Title);
            viewModel.ActivateCommands();
            WinCloseClicked += (sender, e) => OnOptionsDialogCloseClicked(this, null);
            // Deactivation on Closed pairs with the activation above, so commands stop running
            // once the window is gone.
            Closed += (sender, e) =>
            {
                viewModel.DeactivateCommands();
                _closeCommand.Deactivate();
            };
        }

        private void AddCommandButton(CommandModel model, bool isDefault)
        {
            if (model == null)
            {
                return;
            }

            var button = new Button { Command = model.Command, Content = model.Description, IsDefault = isDefault, MinWidth = 80, Margin = new Thickness(4, 0, 0, 0) };
            CreateCommandBinding.SetCommand(button, model);
            AddButton(button);
        }

        /// <summary>Closing without OK: the page's cancel command decides (it asks about unsaved changes); without one the dialog just closes.</summary>
        internal void OnOptionsDialogCloseClicked(object sender, ExecutedRoutedEventArgs e)
        {
            // A missing cancel model and a cancel command that cannot run both lead to the plain
            // close below.
            ICommand cancel = _viewModel.CancelCommandModel?.Command;
            if (cancel != null && cancel.CanExecute(null))
            {
                cancel.Execute(null);
            }
            else if (!IsClosed)
            {
                JustClose(true);
            }
        }
    }
}
