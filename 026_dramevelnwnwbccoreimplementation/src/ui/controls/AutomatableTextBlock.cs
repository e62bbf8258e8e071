/*
 * Gives a text block its own automation peer, so UI automation treats it as a control element and
 * reads its name as the labeling element's name followed by its own text.
 */
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Textblock which provides the Name and LabeledBy for Automation part
    /// </summary>
    public class AutomatableTextBlock : TextBlock
    {
        protected override AutomationPeer OnCreateAutomationPeer()
        {
            return new AutomatableTextBlockAutomationPeer(this);
        }

        // AutomationPeer specifically for AutomatableTextBlock
        private class AutomatableTextBlockAutomationPeer : TextBlockAutomationPeer
        {
            public AutomatableTextBlockAutomationPeer(TextBlock owner)
                : base(owner)
            { 
            }

            /// <summary>
            /// Returning true makes automation clients see the block in the control view of the
            /// automation tree.
            /// </summary>
            protected override bool IsControlElementCore()
            {
                return true;
            }

            protected override string GetNameCore()
            {
                string name = ((AutomatableTextBlock)Owner).Text;

                // Try to Get the Labeledby.
                AutomationPeer labeledByPeer = GetLabeledByCore();
                if (labeledByPeer != null)
                {
                    string labeledBy = labeledByPeer.GetName();
                    // For example, a label named "User" and Text "Smith" give "User Smith"; with
                    // no labeling peer the name is just the Text.
                    name = labeledBy + " " + name;
                }

                return name;
            }
        }
    }
}
