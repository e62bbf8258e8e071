using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Media.Effects;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Views
{
    /// <summary>
    /// XAML converter that defines the ScriptIcon Background in the NaviHistoryView.
    /// </summary>
    public class ScriptingIconBackgroundConverter : IMultiValueConverter
    {
        /// <summary>
        /// Generates the Color that the icon button should change
        /// </summary>
        /// <param name="values"></param>
        /// <param name="targetType"></param>
        /// <param name="parameter"></param>
        /// <param name="culture"></param>
        /// <returns></returns>
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            // prepare the default transparent brush
            System.Windows.Media.Brush result = Brushes.Transparent;

            // if value has been bound
            if (values[0] != DependencyProperty.UnsetValue)
            {
                // Reads only values[0]; the other bound values are ignored.
                SapGuiScriptingState state = (SapGuiScriptingState)values[0];

                // pick the background color of the Theme according to the scripting state
                switch (state)
                {
                    case SapGuiScriptingState.SCRIPTING_RECORDING: 
                        // The icon color converter paints the icon in the pressed button text
                        // color for these states, so the icon stands out on this background.
                        result = App.Current.TryFindResource("sapPositive") as SolidColorBrush;
                        break;
                    case SapGuiScriptingState.SCRIPTING_ABORTED: 
                        result = App.Current.TryFindResource("sapNegative") as SolidColorBrush;
                        break;
                    default: 
                        // Idle and any other state leave the background transparent, just as when
                        // the value is unbound.
                        result = Brushes.Transparent;
                        break;
                    }
            }
            return result;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
