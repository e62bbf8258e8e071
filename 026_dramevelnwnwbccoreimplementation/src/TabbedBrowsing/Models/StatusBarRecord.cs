/*
 * A bindable title/value pair for one status bar slot. Each setter raises its change notification
 * only when the new value differs, so setting the same text again causes no refresh.
 */
using dramevel.nw.nwbc.core.implementation.MVVM;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Models
{
  public class StatusBarRecord : DataModel
  {
    private string _title;
    private string _value;
    private bool _isVisible;

    public string Title
    {
      get { return _title; }
      set
      {
        if (value != _title)
        {
          _title = value;
          SendPropertyChanged("Title");
        }
      }
    }

    public string Value
    {
      get { return _value; }

      set
      {
        if (_value != value)
        {
          _value = value;
          SendPropertyChanged("Value");
        }
      }
    }

    public bool IsVisible
    {
      get { return _isVisible; }
      set
      {
        if (_isVisible != value)
        {
          _isVisible = value;
          SendPropertyChanged("IsVisible");
        }
      }
    }

    public override string ToString()
    {
      string output = "";
      if (Title != null && Value != null)
      {
        // Underscores are access-key markers added to labels, so they are dropped here; for
        // example "_System" and "ABC" give "System ABC". If either part is null, the result is an
        // empty string.
        output = Title.Replace("_", "") + " " + Value;
      }
      return output;
    }
  }
}
