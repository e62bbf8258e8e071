using System;
using System.Windows;
using System.Windows.Data;

using dramevel.nw.nwbc;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    /// <summary>
    /// This class converts from a combination of values (IsSapGuiButtonExpanded, CanvasAppType, SapGuiScreenPersonasState) to visibility
    /// </summary>
    class PersonasVisibilityConverter : IMultiValueConverter
    {
        /// <summary>
        /// Needs three values in this order: expanded flag, CanvasAppType and
        /// SapGuiScreenPersonasStates.
        /// </summary>
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            Visibility tempVisibility = Visibility.Collapsed;
            if (values[0] != DependencyProperty.UnsetValue && values[1] != DependencyProperty.UnsetValue && values[2] != DependencyProperty.UnsetValue)
            {
                // true if WebUi window button is expanded
                bool isExpanded = (bool)values[0];
                // The Canvas App Type
                CanvasAppType type = (CanvasAppType)values[1];
                // The GUI Screen Personas State
                bool isScreenPersonasAvailable = !((SapGuiScreenPersonasStates)values[2]).Equals(SapGuiScreenPersonasStates.NONE);

                // Show the Personas toolbar toggle button when 
                // 1. WebUi Window button is expanded 
                // 2. GUI Screen Personas contains Controls or default exits
                if ((isExpanded && type.Equals(CanvasAppType.GUI_SCRIPT_METADATA)) && isScreenPersonasAvailable)
                {
                    tempVisibility = Visibility.Visible;
                }
            }
            return tempVisibility;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    /// <summary>
    /// This class converts from a combination of values (is WebUi window button active, is toggle button active) to fontBrush
    /// </summary>
    class IsPersonasActiveFontBrushConverter : IMultiValueConverter
    {
        /// <summary>
        /// Expects two values: the WebUi window button state, then the toggle state.
        /// </summary>
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Resource lookup can return null when the key is missing, and the binding then gets
            // null.
            System.Windows.Media.SolidColorBrush tempBrush = App.Current.TryFindResource("sapIconButtonTextColor") as System.Windows.Media.SolidColorBrush;
            if (values[0] != DependencyProperty.UnsetValue && values[1] != DependencyProperty.UnsetValue)
            {
                bool isToogleButtonActive = (bool)values[1];
                // The toggle state wins over the window button, so a pressed toggle always uses
                // the pressed colour.
                if (isToogleButtonActive)
                {
                    tempBrush = App.Current.TryFindResource("sapButtonTextColorPressed") as System.Windows.Media.SolidColorBrush;
                }
                else
                {
                    bool isWebUiWindowButtonActive = (bool)values[0];
                    if (isWebUiWindowButtonActive)
                    {
                        tempBrush = System.Windows.Media.Brushes.White;
                    }
                }
            }

            return tempBrush;
        }

        public object[] ConvertBack(object value, Type[] targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
