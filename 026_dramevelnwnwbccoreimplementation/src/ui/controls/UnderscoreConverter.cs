using System;
using System.Windows;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.ui.controls {

  /// <summary>
  /// UnderscoreConverter to label a shortcut button. Removes the leading underscore.
  /// Title="_New Tab"     --> Displayed Title="New Tab"
  /// </summary>
  public class UnderscoreConverter : IValueConverter {

    /// <summary>
    /// Convert to string text with _ to text to underline it.
    /// </summary>
    /// <param name="value">Value of the source. Some string with a _</param>
    /// <param name="targetType">Target data type (string)</param>
    /// <param name="parameter"></param>
    /// <param name="culture"></param>
    ///
    /// <returns>Returns Title Without underscore</returns>
    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {

      // Non-strings become null through the as cast. Empty strings and text without a leading
      // underscore pass through unchanged.
      if (!(value is string) ||
          ((string)value).Equals(string.Empty) ||
          !((string)value).StartsWith("_")) {

        return value as string;
      }

      // Only the first underscore is removed, so "__Save" becomes "_Save".
      return ((string)value).Substring(1);

    }

    public object ConvertBack( object value, Type targetType, object parameter, System.Globalization.CultureInfo culture ) {
      // Only one-way bindings are supported.
      throw new Exception("The method or operation is not implemented.");
    }
  }
}
