using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.ui.dialogs
{
    /// <summary>
	/// The content of the support report dialog.
	/// The support report is represented in a tree with nodes and values.
	/// A label and an additional notes control is also provided.
	/// </summary>
    public partial class SupportReportCanvas : UserControl
    {
        public SupportReportCanvas()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Return the model of the tree.
        /// </summary>
        public List<SupportReportNode> Model
        {
            get
            {
                // This assumes the tree's DataContext is an ObjectDataProvider whose data is a
                // List<SupportReportNode>. Any other DataContext makes the cast throw.
                ObjectDataProvider data = (ObjectDataProvider)tree.DataContext;
                return (List<SupportReportNode>)data.Data;
            }
        }
    }
}
