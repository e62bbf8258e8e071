/*
 * Multi-binding converter that picks a foreground brush for a speed-bar menu path from three
 * bools: mouse hover, focus and open child menu, in that order.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace dramevel.nw.nwbc.core.implementation.ui.controls.speedbar
{
    internal class BoolToHighlightedColorConvrter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // While any binding is still unresolved, the fixed gray brush is returned before any
            // cast to bool.
            if (    values[0] == DependencyProperty.UnsetValue
                 || values[1] == DependencyProperty.UnsetValue
                 || values[2] == DependencyProperty.UnsetValue )
            {
                return Brushes.Gray;
            }

            bool isMouseHover       = (bool)values[0];
            bool isFocused          = (bool)values[1];
            bool isChildMenuOpen    = (bool)values[2];

            // Hover alone is not enough: hover with neither focus nor an open child menu falls
            // through to the normal brush.
            if (isMouseHover && ((isChildMenuOpen == true) || (isFocused == true)))
            {
                // Application resources override the built-in White and Gray fallbacks when the
                // keys exist.
                return App.Current.Resources.Contains("MenuItemPathHoverForegroundColor") ?
                    App.Current.Resources["MenuItemPathHoverForegroundColor"] : Brushes.White;
            }
            else
            {
                return App.Current.Resources.Contains("MenuItemPathForegroundColor") ?
                    App.Current.Resources["MenuItemPathForegroundColor"] : Brushes.Gray;
            }
        }
        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new System.NotSupportedException();
        }
    }
}
