using System;
using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.core.implementation.ui.windows.CustomChrome;
using dramevel.nw.nwbc.uiutil.implementation;


namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    /// <summary>
    /// Yields the offset given as the converter parameter, scaled by the main window's DPI factor
    /// when a menu item is bound, so the dropdown lines up at any display scale.
    /// </summary>
    public class MenuHorizontalOffsetConverter : ValueConverter<MenuItem, double>
    {

        /// <summary>
        /// The Convert method is adjusted in such a way that the MenuItem has a normal horizontal offset depending to the current display scale factor
        /// and adjust the alignment of the connection dropdownmenu over the "switch" button of the titlebar as same as the alignment over the connection logo button of the colored titlebar.
        /// </summary>
        protected override double Convert(MenuItem value, object parameter, System.Globalization.CultureInfo culture)
        {
            double retValue;

            if (value != DependencyProperty.UnsetValue)
            {
                CustomChromeWindow mainWindow = UiUtil.Ancestor<CustomChromeWindow>(value);
                // Example: a parameter of 10 with a scale factor of 1.5 gives an offset of 15.
                retValue = System.Convert.ToDouble(parameter) * mainWindow.DpiScaleFactor;
            }
            else
            {
                // Without a bound menu item the parameter is used unscaled.
                retValue = System.Convert.ToDouble(parameter);
            }
            return retValue;
        }
    }
}
