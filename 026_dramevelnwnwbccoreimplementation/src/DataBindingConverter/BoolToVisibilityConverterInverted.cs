/*
 * Maps a boolean to visibility with the sense inverted: true hides the target, while false or an
 * unusable value shows it. Only one-way binding works, because ConvertBack throws.
 */
using System;
using System.Windows;
using System.Windows.Data;

using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class BoolToVisibilityConverterInverted : IValueConverter
    {
        /// <summary>
        /// The visibility used for true. Collapsed, the default, frees the layout space, while
        /// setting Hidden keeps it.
        /// </summary>
        private Visibility _hiddenOrCollapse = Visibility.Collapsed;

        public Visibility HiddenOrCollapse
        {
            get { return this._hiddenOrCollapse; }
            set { this._hiddenOrCollapse = value; }
        }

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                return ((bool)value) == true ? _hiddenOrCollapse : Visibility.Visible;
            }
            catch (System.Exception e)
            {
                // Non-bool input, such as null, lands here and falls back to Visible.
                DebugUtil.IgnoreException(e, "Conversion failed: " + value);
                return Visibility.Visible;
            }

        }


        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new System.Exception("The method or operation is not implemented.");
        }
    }
}
