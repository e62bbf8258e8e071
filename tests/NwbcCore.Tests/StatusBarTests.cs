using System.Collections.Generic;
using System.ComponentModel;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Models;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;
using Xunit;

namespace NwbcCore.Tests
{
    public class StatusBarTests
    {
        [Fact]
        public void TheRecordsReportCountAndIndexerChangesToABinding()
        {
            var records = new StatusBarInfosCollection();
            var names = new List<string>();
            ((INotifyPropertyChanged)records).PropertyChanged += (sender, e) => names.Add(e.PropertyName);

            var record = new StatusBarRecord { Title = "_System", Value = "ABC" };
            records.Add(record);
            records.SelectedRecord = record;

            Assert.Equal(new[] { "Count", "Item[]", "SelectedRecord" }, names);
        }
    }
}
