using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
  /// <summary>
  /// Converts to decide whether the system information is collapsed or expanded.
  /// </summary>
  public class SystemInfoExpandedConverter : IMultiValueConverter
  {
    /// <summary>
    /// The last selected system as a string.
    /// </summary>
    private String lastSelection = ""; // last selection stored as a string value
    /// <summary>
    /// These fields keep state between calls, so each result depends on earlier conversions made by
    /// the same converter instance. Bindings that share one instance also share this state.
    /// </summary>
    private int _windowWidth;
    private int _statusbarWidth;
    private bool _isMinimized;
    private int _expandedWidth;
    private int _collapsedWidth;
    private bool _isExpanded;
    private int _distance;
		
    /// <summary>
    /// Converts the binding values to the expanded state of the system information.
    /// </summary>
    public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
    {
      // the values must be set to the correct values before we can start converting
      // we cannot start earlier, because it is possible that this converter is called too early
      // so we have to return the last known minimized state
      if (values[0] != DependencyProperty.UnsetValue
        && values[1] != DependencyProperty.UnsetValue
        && values[2] != DependencyProperty.UnsetValue
        && values[3] != null)
      {
				_isMinimized = (bool)values[0];
        _windowWidth = System.Convert.ToInt32(values[1]);
        _statusbarWidth = System.Convert.ToInt32(values[2]);
      
        // store the new value 
        String newSelection = values[3].ToString();
        // A new selection resets the state to expanded. The next measurement is then taken as the
        // expanded width.
        if (lastSelection != newSelection)
        {
          // the first time the new column width is calculated, then expand
          lastSelection = newSelection;
          _isExpanded = true;
        }

        // identify the width needed by the current values
	      if (_isExpanded)
	      {
		      _expandedWidth = _statusbarWidth;

					// treeview will be expanded all the time, if complete text fits into the treeview
					_distance = _windowWidth / 2 - _expandedWidth - 85;

					// Example: window 1000 and status bar 200 give 1000/2 - 200 - 85 = 215. The
					// bar stays expanded only if 215 exceeds the last stored collapsed width.
					_isExpanded = _distance > _collapsedWidth;
				}
	      else
	      {
		      _collapsedWidth = _statusbarWidth;

					// treeview will only be expanded, if complete text fits into the treeview
		      _distance = _windowWidth / 2 - _collapsedWidth - 85;

					// Each state tests the room left against the width stored for the other state.
					// The state flips only when that other layout would fit.
					_isExpanded = _distance > _expandedWidth;
	      }

        return _isExpanded;
      }

	    // While any input is unset, the last minimized flag is returned. It starts as false.
	    return _isMinimized;
    }

    public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
    {
      throw new NotSupportedException();
    }
  }
} // END namespace
