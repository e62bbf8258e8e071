using System;
using System.Globalization;
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
  /// <summary>
  /// The converter for the margin depending on the flow direction.
  /// </summary>
  class FlowDirectionMarginConverter : System.Windows.Data.IMultiValueConverter
  {
    #region IValueConverter Members

    /// <summary>
    /// values[0] is the flow direction and values[1] the tab-header flag. The left margin is 6 for
    /// left-to-right with a header, 13 otherwise with a header, and else 9. The top margin is
    /// always 8.
    /// </summary>
    public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
    {
      Thickness newMargin = new Thickness(9, 8, 0, 0);

      // values are set and can be used for the flow direction calculation
      if(values[0] != DependencyProperty.UnsetValue 
        && values[1] != DependencyProperty.UnsetValue)
      {
        // collect values
        FlowDirection currentFlowDirection = (FlowDirection)values[0];
        // A null or non-bool value throws on this cast.
        bool isTabHeaderSet = (bool)values[1];

        // calculate correct margin
        if ((currentFlowDirection == FlowDirection.LeftToRight) && isTabHeaderSet)
        {
          newMargin = new Thickness(6, 8, 0, 0);
        }
        else if (isTabHeaderSet)
        {
          newMargin = new Thickness(13, 8, 0, 0);
        }
      }

      return newMargin;
    }

    public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
    {
      throw new NotSupportedException();
    }
    #endregion
  }
} // END namespace
