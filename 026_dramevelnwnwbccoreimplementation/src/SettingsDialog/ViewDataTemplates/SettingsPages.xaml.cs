using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewDataTemplates
{
    /// <summary>The views of the settings dialog pages (personalize, support, connection lists, web connection form, favourite choice).</summary>
    public partial class SettingsPages : ResourceDictionary
    {
        public SettingsPages()
        {
            InitializeComponent();
        }
    }
}
