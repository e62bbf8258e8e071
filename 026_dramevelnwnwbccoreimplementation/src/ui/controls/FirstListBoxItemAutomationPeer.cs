using System;
using System.Windows.Automation;
using System.Windows.Automation.Peers;
using System.Windows.Automation.Provider;
using System.Windows.Controls;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// AutomationPeer to expose the accessibility of a ListBoxItem holding a NaviTreeViewModel.
    /// </summary>
    public class FirstListBoxItemAutomationPeer : ListBoxItemAutomationPeer, IExpandCollapseProvider
    {
        private NaviTreeViewModel _item;
        private SelectorAutomationPeer _selectorAutomationPeer;

        public FirstListBoxItemAutomationPeer(object item, SelectorAutomationPeer selectorAutomationPeer) : base(item, selectorAutomationPeer)
        {
            // The item is kept only when it is a NaviTreeViewModel; for any other item _item stays
            // null, and the peer then reports a plain list item that has no expand or collapse
            // support.
            _item = item as NaviTreeViewModel;
            _selectorAutomationPeer = selectorAutomationPeer;
            
        }

        protected override string GetClassNameCore()
        {
            return "ListBoxItem";
        }

        protected override AutomationControlType GetAutomationControlTypeCore()
        {
            // Entries with children are announced as tree items, so screen readers offer expand
            // and collapse on them. Leaf entries and items that are not models stay list items.
            if (_item != null && _item.HasChildren)
                return AutomationControlType.TreeItem;
            else
                return AutomationControlType.ListItem;
        }

        public override object GetPattern(PatternInterface patternInterface)
        {
            // ExpandCollapse is offered only when the entry has children, which matches the
            // TreeItem control type above.
            if (patternInterface == PatternInterface.ExpandCollapse && _item != null && _item.HasChildren)
                return this;
            else if (patternInterface == PatternInterface.ScrollItem)
                return this;

            return base.GetPattern(patternInterface);
        }

        /// <summary>
        /// This method raise the Expand Collapse State changed event
        /// </summary>
        /// <param name="oldValue"></param>
        /// <param name="newValue"></param>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal void RaiseExpandCollapseAutomationEvent(bool oldValue, bool newValue)
        {
            // Listeners to the ExpandCollapse state property get this change. This method does not
            // change IsExpanded itself.
            RaisePropertyChangedEvent(
            ExpandCollapsePatternIdentifiers.ExpandCollapseStateProperty,
            oldValue ? ExpandCollapseState.Expanded : ExpandCollapseState.Collapsed,
            newValue ? ExpandCollapseState.Expanded : ExpandCollapseState.Collapsed);
        }

        #region IExpandCollapseProvider

        /// <summary>
        /// This method exposesProcedural interaction model for expanding an element that can expand and collapse.
        /// </summary>
        public void Expand()
        {
            if (null != _item)
                _item.IsExpanded = true;
        }

        /// <summary>
        /// This method exposes Procedural interaction model for collapsing an element that can expand and collapse.
        /// </summary>
        public void Collapse()
        {
            if(null != _item)
                _item.IsExpanded = false;
        }

        /// <summary>
        /// Gets a value that specifies the UI Automation's interpretation of the collapsed/expanded state of the element.
        /// </summary>
        public ExpandCollapseState ExpandCollapseState
        {
            get
            {
                // With no model item the state reads as Collapsed, and Expand and Collapse do
                // nothing.
                if (_item != null)
                {
                    if (!_item.IsExpanded)
                        return ExpandCollapseState.Collapsed;
                    else
                        return ExpandCollapseState.Expanded;
                }
                else
                    return ExpandCollapseState.Collapsed;
            }
        }
        #endregion

        protected override int GetPositionInSetCore()
        {
            ItemsControl parent = _selectorAutomationPeer.Owner as ItemsControl;

            if (null != parent)
            {
                ItemCollection itemCol = parent.Items;
                // IndexOf is zero-based and the position in the set is one-based, so the third
                // entry has index 2 and position 3. An item that is not in the collection gives
                // -1, which yields position 0.
                return itemCol.IndexOf(_item) + 1;
            }

            // fallback for non existing owner
            return base.GetPositionInSetCore();
        }

        protected override int GetSizeOfSetCore()
        {
            ItemsControl parent = _selectorAutomationPeer.Owner as ItemsControl;

            if (null != parent)
            {
                // This counts every item in the owning list, whether or not it has children, so it
                // is the same set that the position is taken from.
                return parent.Items.Count;
            }

            // fallback for non existing owner
            return base.GetSizeOfSetCore();
        }
    }
}
