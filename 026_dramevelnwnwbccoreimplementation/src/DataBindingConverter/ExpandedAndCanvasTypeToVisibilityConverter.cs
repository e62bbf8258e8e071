using System;
using System.Windows;
using System.Windows.Data;

using dramevel.nw.nwbc;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    /// <summary>
    /// Collapsed unless all three bound values are set and the button is expanded, the canvas is
    /// GUI_SCRIPT_METADATA and scripting is not OFF.
    /// </summary>
    class ExpandedAndCanvasTypeToVisibilityConverter: IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            Visibility tempVisibility = Visibility.Collapsed;
            // Any unset source, for example while the binding is still resolving, keeps the button
            // collapsed instead of failing on the casts below.
            if (values[0] != DependencyProperty.UnsetValue && values[1] != DependencyProperty.UnsetValue && values[2] != DependencyProperty.UnsetValue)
            {
                // true if WebUi window button is expanded
                bool isExpanded = (bool)values[0];   
                // The Canvas App Type
                CanvasAppType type = (CanvasAppType)values[1]; 
                // The GUI scripting state
                SapGuiScriptingState scriptingState = (SapGuiScriptingState)values[2];

                // Show the Personas toolbar button if 
                // 1. WebUi Window button is expanded 
                // 2. The page has a scripting support
                // 3. GUI scripting is not off
                if (isExpanded && type.Equals(CanvasAppType.GUI_SCRIPT_METADATA) && scriptingState != SapGuiScriptingState.OFF)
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
}
