/*
 * Combo box whose items can carry an ICommand, so that picking such an item runs the command
 * instead of leaving that item selected. OnSelectionChanged restores the previous selection and
 * executes the item's command. The dropdown open and close overrides enable command items only
 * while the list is shown. InitialText is a plain string property that defaults to empty.
 */
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    public class ComboBoxExtended : ComboBox
    {
        public static readonly DependencyProperty InitialTextProperty =
          DependencyProperty.Register("InitialText",
          typeof(string),
          typeof(ComboBoxExtended),
          new UIPropertyMetadata(""));

        public string InitialText
        {
            get { return (string)GetValue(InitialTextProperty); }
            set { SetValue(InitialTextProperty, value); }
        }


        /// <summary>
        /// OnSelectionChanged and ActivateCommands read this from each item, and the static
        /// accessors let it be set on any DependencyObject, not just this control.
        /// </summary>
        public static readonly DependencyProperty ItemCommandProperty =
            DependencyProperty.Register("ItemCommand", typeof(ICommand), typeof(ComboBoxExtended), new UIPropertyMetadata(null));

        public static ICommand GetItemCommand(DependencyObject obj)
        {
            return (ICommand)obj.GetValue(ItemCommandProperty);
        }

        public static void SetItemCommand(DependencyObject obj, ICommand value)
        {
            obj.SetValue(ItemCommandProperty, value);
        }

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectionChanged(e);
            foreach (object item in e.AddedItems)
            {
                DependencyObject newSelectedItem = item as DependencyObject;
                if (newSelectedItem != null)
                {
                    ICommand command = GetItemCommand(newSelectedItem);
                    if (command != null)
                    {
                        // Puts the selection back to the first item it replaced, or clears it if
                        // nothing was selected, so the command item does not remain selected. This
                        // assignment raises a nested selection change through this method.
                        if (e.RemovedItems.Count > 0)
                        {
                            SelectedItem = e.RemovedItems[0];
                        }
                        else
                        {
                            SelectedItem = null;
                        }
                        // The item itself is passed to both CanExecute and Execute. A command that
                        // refuses the item still undoes the selection.
                        if (command.CanExecute(item))
                        {
                            command.Execute(item);
                        }
                    }
                }
            }
        }

        protected override void OnDropDownOpened(System.EventArgs e)
        {
            base.OnDropDownOpened(e);
            ActivateCommands(true);
        }

        protected override void OnDropDownClosed(System.EventArgs e)
        {
            base.OnDropDownClosed(e);
            ActivateCommands(false);
        }

        /// <summary>
        /// Sets IsEnabled on FrameworkElement items that have a command: true when the dropdown
        /// opens, false when it closes. Other items are left unchanged.
        /// </summary>
        private void ActivateCommands(bool enable)
        {
            foreach (object item in Items)
            {
                FrameworkElement newSelectedItem = item as FrameworkElement;
                if (newSelectedItem != null)
                {
                    ICommand command = GetItemCommand(newSelectedItem);
                    if (command != null)
                    {
                        newSelectedItem.IsEnabled = enable;
                    }
                }
            }
        }
    }
}
