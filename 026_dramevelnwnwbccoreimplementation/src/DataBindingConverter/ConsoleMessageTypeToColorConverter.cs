/*
 * Maps a console message type to a text brush: dark red for errors, dark yellow for warnings and
 * black for every other type. Only the forward direction is implemented.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using dramevel.nw.nwbc.browser;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class ConsoleMessageTypeToColorConverter : IValueConverter
    {
        /// <summary>
        /// The brushes are created once per converter instance, and the same objects are returned
        /// on every call, so all bound items share them.
        /// </summary>
        private SolidColorBrush ErrorBrush = new SolidColorBrush(Color.FromRgb(128, 0, 0));
        private SolidColorBrush WarningBrush = new SolidColorBrush(Color.FromRgb(96, 96, 0));
        private SolidColorBrush DefaultBrush = new SolidColorBrush(Color.FromRgb(0, 0, 0));

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Unboxing requires the value to be a ConsoleMessageType, so any other type throws
            // here.
            ConsoleMessageType type = (ConsoleMessageType)value;

            switch (type)
            {
                case ConsoleMessageType.Error:
                    return ErrorBrush;
                case ConsoleMessageType.Warning:
                    return WarningBrush;
                default:
                    return DefaultBrush;
            }            
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
