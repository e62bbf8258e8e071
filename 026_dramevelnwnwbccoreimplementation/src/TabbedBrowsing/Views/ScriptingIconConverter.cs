using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media.Effects;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.uiutil.implementation;
using FontIcons = dramevel.nw.nwbc.uiutil.implementation.FontIcons;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Views
{
    /// <summary>
    /// XAML converter that defines the ScriptIcon in the NaviHistoryView.
    /// Possible Values are the Settings Icon or the Stop Icon
    /// </summary>
    public class ScriptingIconConverter : IValueConverter
    {
        /// <summary>
        /// Generates the icon character for the scripting state
        /// </summary>
        /// <param name="value"></param>
        /// <param name="targetType"></param>
        /// <param name="parameter"></param>
        /// <param name="culture"></param>
        /// <returns></returns>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Stays 0 when the value is unbound, so the converter still returns the string for
            // code point 0 rather than a blank.
            int charToEncode = 0;

            // if value is not correctly set, return an empty string
            if (value != DependencyProperty.UnsetValue)
            {
                // A bound value that is not a SapGuiScriptingState throws InvalidCastException
                // here.
                SapGuiScriptingState state = (SapGuiScriptingState)value;

                // if state is scriptong aborted
                if (state == SapGuiScriptingState.SCRIPTING_ABORTED)
                {
                    // Only the aborted state shows the stop icon; recording, idle and every other
                    // state show settings.
                    charToEncode = System.Convert.ToInt32(FontIcons.FontIcon.stop);
                }
                else
                // all other cases
                {
                    charToEncode = System.Convert.ToInt32(FontIcons.FontIcon.settings);
                }
            }

            // encode character as UTF-32
            return char.ConvertFromUtf32(charToEncode);
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Binding is one way only; two-way bindings throw here.
            throw new NotImplementedException();
        }
    }
}
