/*
 * Builds a tab tooltip of the form "custom title - original title" when the third bound value is
 * an element whose DataContext is a TabModel. Any other input gives null, so no tooltip text is
 * produced.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter {
    public class TitleToolTipConverter : IMultiValueConverter {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            string hdr = values[0] as string;
            string customTitle = values[1] as string;
            // The element passed as the third value supplies the tab's model, so values must hold
            // at least three entries or indexing throws.
            FrameworkElement converterParam = values[2] as FrameworkElement;

            if (converterParam != null)
            {
                TabModel tm = converterParam.DataContext as TabModel;
                if (tm != null)  // In case it's tab item
                {
                    // The original title comes from the model. A null custom title still gives " -
                    // " plus the original title, because string concatenation treats null as
                    // empty. For example, "Orders" and "Sales Overview" give "Orders - Sales
                    // Overview".
                    string originalTitle = tm.GetAppropriateOriginalTitle();
                    try
                    {
                        return customTitle + " - " + originalTitle;
                    }
                    catch (Exception e)
                    {
                        Log.LogException(e, "TitleToolTipConverter : Try to set tooltip for pinned tab with custom title failed");
                    }
                }
            }

            return null;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
