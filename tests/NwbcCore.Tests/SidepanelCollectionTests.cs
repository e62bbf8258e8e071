using System.Collections.Generic;
using System.ComponentModel;
using dramevel.nw.nwbc.core.implementation.Sidepanel;
using Xunit;

namespace NwbcCore.Tests
{
    public class SidepanelCollectionTests
    {
        [Fact]
        public void TheSidePanelListTellsItsBindingsWhenAPanelIsAdded()
        {
            var panels = new SidepanelCollection();
            var changed = new List<string>();
            ((INotifyPropertyChanged)panels).PropertyChanged += (sender, e) => changed.Add(e.PropertyName);

            panels.Add(new object());

            Assert.Equal(new[] { "Count", "Item[]" }, changed);
        }
    }
}
