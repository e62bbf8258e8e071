/*
 * Code-behind for a XAML resource dictionary; the constructor loads the resources declared in its
 * markup through InitializeComponent.
 */
using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.browser;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Views
{
    public partial class FioriApiTestView : ResourceDictionary
    {
        public FioriApiTestView()
        {
            InitializeComponent();
        }
    }
}
