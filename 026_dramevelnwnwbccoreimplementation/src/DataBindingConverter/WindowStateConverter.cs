/*
 * Translates between the Win32 numeric window states 1, 2 and 3 and the WPF WindowState enum in
 * both directions, through the typed overrides of the ValueConverter base.
 */
using System;
using System.Globalization;
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
  /// <summary>
  /// Converter class to provide Window State conversion
  /// between NativeWin32.WindowState and WPF System.Windows.WindowState.
  /// </summary>
  public class WindowStateConverter : ValueConverter<int, WindowState>
  {
    /// <summary>
    /// Messages for the ArgumentException thrown when a value lies outside the three known states.
    /// </summary>
    private const string Error_InvalidWin32State = "The value is no Win32 window state (1 normal, 2 minimized, 3 maximized).";
    private const string Error_InvalidWPFState = "The value is no WPF window state.";

    /// <see cref="ValueConverter.Convert(object, object, System.Globalization.CultureInfo)" />
    protected override WindowState Convert(int state, object parameter, CultureInfo culture)
    {
      switch (state)
      {
        case 1: return WindowState.Normal;
        case 2: return WindowState.Minimized;
        case 3: return WindowState.Maximized;
      }
      // Any other integer, for example 0 or 4, ends here.
      throw new ArgumentException(Error_InvalidWin32State);
    }

    /// <see cref="ValueConverter.ConvertBack(object, object, System.Globalization.CultureInfo)" />
    protected override int ConvertBack(WindowState state, object parameter, CultureInfo culture)
    {
      switch (state)
      {
        case WindowState.Normal: return 1;
        case WindowState.Minimized: return 2;
        case WindowState.Maximized: return 3;
      }
      // A WindowState outside the three named members, such as a value cast from an out-of-range
      // integer, throws here.
      throw new ArgumentException(Error_InvalidWPFState);
    }
  }

} // END namespace
