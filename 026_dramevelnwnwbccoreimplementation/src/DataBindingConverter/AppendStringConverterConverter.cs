/*
 * Turns any bound value into its string form and adds the configured suffix, for one-way bindings
 * only; for example, value 42 with StringToAppend " %" gives "42 %".
 */
using System;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
  /// <summary>
  /// The converter which appends a string to the value.
  /// </summary>
  class AppendStringConverterConverter : IValueConverter
  {
    public string StringToAppend { get; set; }
    #region IValueConverter Members

    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      string str = value.ToString();
      // A null suffix leaves the string form unchanged; the value itself must not be null, since
      // ToString is called on it.
      if (StringToAppend != null)
      {
        str = str + StringToAppend;
      }
      return str;
    }

    public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      throw new NotSupportedException();
    }
    #endregion
  }
} // END namespace
