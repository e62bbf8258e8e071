/*
 * Observable collection that can add a batch of items and then raise one Reset change event
 * instead of one Add event per item.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels;

public class RangeObservableCollection<T> : ObservableCollection<T>
{
    bool _suppressNotification = false;

    protected override void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
    {
        if (!_suppressNotification)
            base.OnCollectionChanged(e);
    }

    public void AddRange(IEnumerable<T> list)
    {
        if (list == null)
            throw new ArgumentNullException("list");

        // While the flag is set, change events raised by Add are dropped, not queued.
        _suppressNotification = true;

        foreach (T item in list)
        {
            Add(item);
        }
        _suppressNotification = false;
        // Reset makes bound views re-read the whole list, and it is raised even when the batch was
        // empty.
        OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
    }
}
