/*
 * Turns a FontIcon value into a string holding the character whose code point equals the enum's
 * numeric value, for display with an icon font.
 */
using System;
using System.Globalization;
using dramevel.nw.nwbc.uiutil.implementation.FontIcons;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
  public class FontIconConverter : ValueConverter<FontIcon, string>
  {
    protected override string Convert(FontIcon value, object parameter, CultureInfo culture)
    {
      int code = System.Convert.ToInt32(value);
      return System.Char.ConvertFromUtf32(code);
    }
  }
} // END namespace
