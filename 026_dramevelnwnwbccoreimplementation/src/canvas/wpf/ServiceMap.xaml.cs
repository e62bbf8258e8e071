/*
 * Code-behind for a WPF user control whose layout is loaded from its XAML by InitializeComponent.
 */
using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.util.trace;
using System.Windows.Markup;

namespace dramevel.nw.nwbc.core.implementation.canvas.wpf
{
    public partial class ServiceMap : UserControl
    { 
        public ServiceMap()
        {
            InitializeComponent();
        }
    }
}
