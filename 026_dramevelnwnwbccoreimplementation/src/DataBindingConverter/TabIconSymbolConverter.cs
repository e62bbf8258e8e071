/*
 * Maps an icon name to its font icon character through FontIconMapping, after dropping the last
 * five characters when the name mentions a 48x48 or 16x16 size.
 */
using System;
using System.Globalization;
using dramevel.nw.nwbc.uiutil.implementation.FontIcons;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
  public class TabIconSymbolConverter : ValueConverter<String, String>
  {
    protected override string Convert(String value, object parameter, CultureInfo culture)
    {
      int code = 0;
      // A name for which IsSet is false gives the character for code 0, while a name absent from
      // the mapping gives null.
      if (value.IsSet())
      {
        string iconName = value;
        if(value.Contains("48x48") || value.Contains("16x16"))
        {
          iconName = value.Substring(0, value.Length - 5);
        }

        if (FontIconMapping.Mapping.ContainsKey(iconName))
        {
          FontIcon icon = FontIconMapping.Mapping[iconName];
          code = (int)icon;
        }
        else
        {
          return null;
        }
      }
      return System.Char.ConvertFromUtf32(code);;
    }
  }
} // END namespace
