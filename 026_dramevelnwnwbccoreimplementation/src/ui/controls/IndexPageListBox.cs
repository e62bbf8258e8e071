/*
 * Builds item containers for navigation tree models: a model with children gets an
 * ExpandableListBoxItem bound to that model, any other model gets an ordinary ListBoxItem, and
 * items that are not models act as their own containers. The automation peer describes the list to
 * assistive tools with a fixed class name and the List control type.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using System.Windows.Automation.Peers;
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
	/// <summary>
	///   Index page listbox
	/// </summary>

	internal class IndexPageListBox : ListBox
    {
        /// <summary>
        /// The item generator asks this just before it requests a container, so the item is kept in
        /// _initItem for GetContainerForItemOverride to read.
        /// </summary>
        protected override bool IsItemItsOwnContainerOverride(object item)
        {
            bool container = !(item is NaviTreeViewModel);
            _initItem = item;
            return container;
        }

        object _initItem;
        protected override DependencyObject GetContainerForItemOverride()
        {
            var treeViewModel = _initItem as NaviTreeViewModel;
            if (treeViewModel != null && treeViewModel.HasChildren)
            {
                var expandableListBoxItem = new ExpandableListBoxItem(treeViewModel);
                // Setting DataContext lets the item's content bind to the tree model.
                expandableListBoxItem.DataContext = treeViewModel;
                return expandableListBoxItem;
            }
            return base.GetContainerForItemOverride();
        }

        protected override AutomationPeer OnCreateAutomationPeer()
        {
           return new IndexPageListBoxAutomationPeer(this);
        }
    }

    public class IndexPageListBoxAutomationPeer : ListBoxAutomationPeer
    {
       public IndexPageListBoxAutomationPeer(ListBox owner)
            : base(owner)
        {
        }

       /// <summary>
       /// Gets the children of this element.
       /// </summary>
       protected override System.Collections.Generic.List<System.Windows.Automation.Peers.AutomationPeer> GetChildrenCore()
       {
          return base.GetChildrenCore();
       }

       protected override System.Collections.Generic.List<System.Windows.Automation.Peers.AutomationPeer> GetControlledPeersCore()
       {
          return base.GetControlledPeersCore();
       }

       protected override int GetSizeOfSetCore()
       {
          return base.GetSizeOfSetCore();
       }

       protected override string GetClassNameCore()
       {
          return "IndexPageListBox";
       }

       protected override System.Windows.Automation.Peers.AutomationControlType GetAutomationControlTypeCore()
       {
          return AutomationControlType.List;
       }

    }
}
