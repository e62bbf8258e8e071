/*
 * Turns a window state into a margin: a maximized window gets the system resize border thickness,
 * and other states get zero.
 */
using System;
using System.Windows;
using System.Windows.Data;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class WindowStateTomarginConverter : IValueConverter
    {
        /// <summary>
        /// This is read once, when the type initializes. On systems older than Vista the margin
        /// stays zero even when the window is maximized.
        /// </summary>
        private static Thickness _resizeBorderThickness = UiUtil.IsOSVistaOrNewer?SystemParameters.WindowResizeBorderThickness: new Thickness();

        public object Convert(object values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Non-WindowState input makes this cast throw.
            WindowState state = (WindowState)values;
            if (state == WindowState.Maximized)
            {
                return _resizeBorderThickness;
            }
            return new Thickness();
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new System.Exception("The method or operation is not implemented.");
        }
    }
}
