/*
 * An observable list of status bar records that also tracks one selected record. Setting
 * SelectedRecord always raises PropertyChanged and then SelectedRecordChanged, even when the same
 * record is assigned again. StatusBarViewModel listens to SelectedRecordChanged to save the chosen
 * index. When a removal takes out the selected record, the selection is reset to null, which fires
 * both notifications.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Collections.Specialized;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Models;
using dramevel.nw.nwbc.core.implementation.util;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{
  public class StatusBarInfosCollection : ObservableCollection<StatusBarRecord>, INotifyPropertyChanged
  {
    private StatusBarRecord _selectedRecord;

    protected override void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
    {
      // The base runs first, so collection listeners see the removal before the selection is
      // cleared.
      base.OnCollectionChanged(e);
      if (e.Action == NotifyCollectionChangedAction.Remove
        && _selectedRecord != null
        && e.OldItems.Contains(_selectedRecord))
      {
        SelectedRecord = null;
      }
    }

    public StatusBarRecord SelectedRecord
    {
      get { return _selectedRecord; }
      set
      {
        // There is no equality check, so assigning the current record still notifies; the view
        // model's restore logic relies on this to run its handler.
        _selectedRecord = value;
        OnPropertyChanged("SelectedRecord");
        OnSelectedRecordChanged();
      }
    }

    public event EventHandler SelectedRecordChanged;

    public void OnSelectedRecordChanged()
    {      
        if (SelectedRecordChanged != null)
        {
            SelectedRecordChanged(this, System.EventArgs.Empty);
        }
    }

    /// <summary>
    /// Exposes the base class's protected PropertyChanged by forwarding subscriptions, so
    /// SelectedRecord notifications reach the same listeners as Count and indexer changes.
    /// </summary>
    protected override event PropertyChangedEventHandler PropertyChanged
    {
      add { base.PropertyChanged += value; }
      remove { base.PropertyChanged -= value; }
    }

    protected virtual void OnPropertyChanged(ChangedPropertyEventArgs args)
    {
      base.OnPropertyChanged(args);
    }

    protected virtual void OnPropertyChanged(string propertyName)
    {
        base.OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
    }
  }
}
