/*
 * Code-behind for a XAML resource dictionary whose constructor loads its markup-declared
 * resources.
 */
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Views
{
    public partial class DatabaseSupportView : ResourceDictionary
    {
        public DatabaseSupportView()
        {
            InitializeComponent();
        }
    }
}
