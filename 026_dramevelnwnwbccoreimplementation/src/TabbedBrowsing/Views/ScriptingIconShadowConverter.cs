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
    /// XAML converter that defines the ScriptIcon ShadowEffect in the NaviHistoryView.
    /// Possible Values are standard colored Drop Shadow Effect (Theme Dependent) or the TOGGLED Color Shadow Effect
    /// </summary>
    public class ScriptingIconShadowConverter : IValueConverter
    {
        /// <summary>
        /// Generates the shadow effect for the scripting state
        /// </summary>
        /// <param name="value"></param>
        /// <param name="targetType"></param>
        /// <param name="parameter"></param>
        /// <param name="culture"></param>
        /// <returns></returns>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // prepare the default ShadowEffect with color being Theme Dependent 
            Effect result = new DropShadowEffect
            {
                Direction = 270,
                Color = (Color)App.Current.Resources["sapContentShadowColor"],
                RenderingBias = RenderingBias.Performance,
                BlurRadius = 0.0,
                ShadowDepth = 1,
                Opacity = .5
            };

            // if value has been bound
            if (value != DependencyProperty.UnsetValue)
            {
                // Any bound value that is not a SapGuiScriptingState throws here instead of
                // falling back to the default shadow.
                SapGuiScriptingState state = (SapGuiScriptingState)value;

                // adapt ShadowEffect color to the toggled shadow color of the Theme, so it
                // matches the true color of the icons
                if (state == SapGuiScriptingState.SCRIPTING_RECORDING || state == SapGuiScriptingState.SCRIPTING_ABORTED)
                {

                    // Recording and aborted use the toggled shadow color, because those states
                    // paint the icon in the toggled color; only the Color differs from the
                    // default.
                    result = new DropShadowEffect
                                {
                                    Direction = 270,
                                    Color = (Color)App.Current.Resources["sapContentShadowColorToggled"],
                                    RenderingBias = RenderingBias.Performance,
                                    BlurRadius = 0.0,
                                    ShadowDepth = 1,
                                    Opacity = .5
                                };
                }
            }
            // Unbound values and every other state keep the default theme shadow made above.
            return result;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }

    }
}
