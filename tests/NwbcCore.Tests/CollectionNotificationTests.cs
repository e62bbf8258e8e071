/*
 * Checks that two collection types raise PropertyChanged with the names data binding listens for.
 * An Add must raise "Count" and then "Item[]". In the status bar collection, setting
 * SelectedRecord also raises its own name. The names are compared as ordered sequences.
 */
using System.Collections.Generic;
using System.ComponentModel;
using dramevel.nw.nwbc.core.implementation.Sidepanel;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Models;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;
using Xunit;

namespace NwbcCore.Tests
{
    public class CollectionNotificationTests
    {
        [Fact]
        public void TheSidePanelListTellsItsBindingsWhenAPanelIsAdded()
        {
            var panels = new SidepanelCollection();
            var changed = new List<string>();
            ((INotifyPropertyChanged)panels).PropertyChanged += (sender, e) => changed.Add(e.PropertyName);

            // SidepanelCollection accepts a plain object here.
            panels.Add(new object());

            Assert.Equal(new[] { "Count", "Item[]" }, changed);
        }

        [Fact]
        public void TheStatusBarRecordsReportCountAndIndexerChangesToABinding()
        {
            var records = new StatusBarInfosCollection();
            var names = new List<string>();
            ((INotifyPropertyChanged)records).PropertyChanged += (sender, e) => names.Add(e.PropertyName);

            var record = new StatusBarRecord { Title = "_System", Value = "ABC" };
            records.Add(record);
            records.SelectedRecord = record;

            // The Add raises Count and Item[], then assigning SelectedRecord raises its own name,
            // in that order.
            Assert.Equal(new[] { "Count", "Item[]", "SelectedRecord" }, names);
        }
    }
}
