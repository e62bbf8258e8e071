using System.Windows;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.dialogs
{
    /// <summary>The content of the dialog that names a folder of the logon pad: one text field.</summary>
    public class EditFolderCanvas : UserControl
    {
        internal readonly TextBox _name = new TextBox { Margin = new Thickness(8), MinWidth = 280 };

        public EditFolderCanvas()
        {
            Width = 320;
            Content = _name;
            Loaded += (sender, e) =>
            {
                _name.Focus();
                _name.SelectAll();
            };
        }
    }
}
