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
    /// XAML converter that defines the ScriptIcon Color in the NaviHistoryView.
    /// </summary>
    public class ScriptingIconColorConverter : IMultiValueConverter
    {
        /// <summary>
        /// Generates the Color that the Icon should change for the button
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
                // Only values[0] is read; more bindings in the MultiBinding have no effect on the
                // result.
                SapGuiScriptingState state = (SapGuiScriptingState)values[0];

                // pick the icon color of the Theme according to the scripting state
                switch (state)
                {
                    case SapGuiScriptingState.SCRIPTING_ABORTED:
                        // The button background is the negative or positive brush in these states,
                        // so the icon takes the pressed button text color. TryFindResource with
                        // "as" yields null if the key is missing, while the Resources indexer on
                        // the two lines below throws instead.
                        result = App.Current.TryFindResource("sapButtonTextColorPressed") as SolidColorBrush;
                        break;
                    case SapGuiScriptingState.SCRIPTING_RECORDING: 
                        result = App.Current.TryFindResource("sapButtonTextColorPressed") as SolidColorBrush;
                        break;
                    case SapGuiScriptingState.SCRIPTING_NONE:
                         result = (SolidColorBrush)App.Current.Resources["sapIconButtonTextColor"];
                        break;
                    default:
                        // Covers any state without its own case, which shows the disabled text
                        // color.
                        result = (SolidColorBrush)App.Current.Resources["sapControlTextColorDisabled"];
                        break;
                }
            }
            // Returns Transparent when the state is unbound, so the icon is hidden until the
            // binding resolves.
            return result;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
