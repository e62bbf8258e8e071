/*
 * Adds a boolean HasSeparator dependency property to a WPF combo box item, so each item can carry
 * that flag for styles or bindings.
 */
using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.util.logging;
using System.Windows.Controls.Primitives;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    internal class NWBCComboBoxItem : ComboBoxItem
    {
        /// <summary>
        /// Registered without metadata, so the default is false and no change callback runs.
        /// </summary>
        public static readonly DependencyProperty HasSeparatorProperty =
            DependencyProperty.Register("HasSeparator", typeof(bool), typeof(NWBCComboBoxItem));

        public bool HasSeparator
        {
            get { return (bool)GetValue(HasSeparatorProperty); }
            set { SetValue(HasSeparatorProperty, value); }
        }
    }
}
