using System.Windows;
using System.Windows.Data;
using System.Windows.Controls;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using System.Windows.Automation.Peers;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Content is a instance of NaviTreeViewModel
    /// </summary>
    public class ExpandableListBoxItem : ListBoxItem
    {
        private readonly NaviTreeViewModel _model;

        /// <summary>
        /// The dependency property for the IsExpanded attribute.
        /// </summary>
        public static readonly DependencyProperty IsExpandedProperty =
          DependencyProperty.Register("IsExpanded", typeof(bool), typeof(ExpandableListBoxItem),
            new PropertyMetadata(false,
                new PropertyChangedCallback(OnIsExpandedChanged)));

        public ExpandableListBoxItem(NaviTreeViewModel model)
            : base()
        {
            _model = model;

            // The two-way binding keeps the model's IsExpanded and this property in step. An
            // automation Expand sets this property and writes it back to the model, and a change
            // on the model updates the item and runs OnIsExpandedChanged.
            Binding b = new Binding("IsExpanded");
            b.Source = _model;
            b.Mode = BindingMode.TwoWay;

            SetBinding(ExpandableListBoxItem.IsExpandedProperty, b);
        }

        /// <summary>
        /// Gets or sets a value that defines whether the item is expanded.
        /// </summary>
        public bool IsExpanded
        {
            get
            {
                return (bool)GetValue(IsExpandedProperty);
            }
            set
            {
                SetValue(IsExpandedProperty, value);
            }
        }

        /// <summary>
        /// This method raises an event when automation peers state of IsExpanded changed.
        /// </summary>
        /// <param name="d"></param>
        /// <param name="e"></param>
        private static void OnIsExpandedChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ExpandableListBoxItem item = d as ExpandableListBoxItem;

            // A peer exists only after automation has asked for one, so with no automation client
            // attached no event is raised.
            ExpandableListBoxItemWrapperAutomationPeer peer = UIElementAutomationPeer.FromElement(item) as ExpandableListBoxItemWrapperAutomationPeer;

            if (peer != null)
                peer.RaiseExpandCollapseAutomationEvent((bool)e.OldValue, (bool)e.NewValue);
        }

        /// <summary>
        /// Create the automation peer for this item
        /// </summary>
        /// <returns></returns>
        protected override AutomationPeer OnCreateAutomationPeer()
        {
            // This supplies the peer that OnIsExpandedChanged looks up to raise the expand and
            // collapse event.
            return new ExpandableListBoxItemWrapperAutomationPeer(this);
        }
    }
}
