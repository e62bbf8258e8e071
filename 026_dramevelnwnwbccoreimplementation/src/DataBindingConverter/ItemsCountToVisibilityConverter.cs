using System;
using System.Windows;
using System.Windows.Data;

using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    /// <summary>
    /// With Limit 2, counts 0 to 2 collapse and 3 shows.
    /// </summary>
    class ItemsCountToVisibilityConverter : IValueConverter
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
        /// <returns> A System.Windows.Visibility value which is set to Visible or Collapsed
        /// depending on whether the counter is bigger than Limit</returns>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                return (int)value > _limit ? Visibility.Visible : Visibility.Collapsed;
            }
            catch (System.Exception e)
            {
                DebugUtil.IgnoreException(e, "Conversion failed: " + value);
                // A non-int count leaves the element visible.
                return Visibility.Visible;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new System.Exception("The method or operation is not implemented.");
        }

    }
}
