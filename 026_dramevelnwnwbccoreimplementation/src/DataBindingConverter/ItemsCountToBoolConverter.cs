using System;
using System.Windows;
using System.Windows.Data;

using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    /// <summary>
    /// True when the count is greater than Limit; with the default 0, any non-empty list gives
    /// true.
    /// </summary>
    class ItemsCountToBoolConverter : IValueConverter
    {
        private int _limit = 0;

        public int Limit
        {
            get { return _limit; }
            set { _limit = value; }
        }

        /// <summary>
        /// checks if there are more items in the list than specified by this converter's Limit property
        /// </summary>
        /// <param name="value">An int value containimg the item counter</param>
        /// <param name="targetType">not used</param>
        /// <param name="parameter">not used</param>
        /// <param name="culture">not used</param>
        /// <returns>A boolean value which is true in case the counter is bigger than Limit</returns>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                // Strictly greater: a count equal to Limit gives false.
                return ((int)value) > _limit;
            }
            catch (System.Exception e)
            {
                DebugUtil.IgnoreException(e, "Conversion failed: " + value);
                // On failure this returns a Visibility, not a bool.
                return Visibility.Visible;
            }

        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new System.Exception("The method or operation is not implemented.");
        }
    }
}
