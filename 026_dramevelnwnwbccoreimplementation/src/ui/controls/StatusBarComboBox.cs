using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Selects an item when the pressed key matches the string Tag on that item's ComboBoxItem
    /// container, compared in lower case.
    /// </summary>
    public class StatusBarComboBox : ComboBox
    {
        public static readonly DependencyProperty SystemInfoMinimizedProperty =
            DependencyProperty.Register("SystemInfoMinimized", typeof(bool), typeof(StatusBarComboBox));

        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            // This is the Key enum name, not the typed character: Key.S gives "s" but Key.D1 gives
            // "d1", so a Tag must match the enum name.
            string keyString = e.Key.ToString().ToLower();
            // The space is used to show the combo box, but cannot be used for all ACS keys because
            // otherwise letter keys like 'S' would not work anymore.
            if (keyString == "space")
            {
                e.Handled = true;
                return;
            }

            // Items with no generated container yet give null and are skipped, so only realized
            // items can be chosen by key.
            foreach (object item in Items)
            {
                ComboBoxItem comboItem = ItemContainerGenerator.ContainerFromItem(item) as ComboBoxItem;
                if (comboItem != null)
                {
                    if (comboItem.Tag != null && comboItem.Tag is String)
                    {
                        string tag = ((String)comboItem.Tag).ToLower();
                        if (tag.Equals(keyString))
                        {
                            // The first match wins, so if two items share a Tag the later one
                            // can't be reached this way.
                            SelectedItem = item;
                            e.Handled = true;
                            return;
                        }
                    }
                }
            }

            base.OnPreviewKeyDown(e);
        }

        /// <summary> Returns whether the SystemInfo Frame has been minimized </summary>
        public Boolean SystemInfoMinimized
        {
            get { return (Boolean)GetValue(SystemInfoMinimizedProperty); }
            set { SetValue(SystemInfoMinimizedProperty, value); }
        }
    }
}
