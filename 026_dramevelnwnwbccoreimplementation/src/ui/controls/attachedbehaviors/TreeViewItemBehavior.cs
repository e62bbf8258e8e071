/*
 * Attached property that, once set to true on a TreeViewItem, marks that item through
 * UIElementBehavior.IsWhileContextMenuHighlighted while its own context menu is open. Static
 * fields remember the single marked item and the event args that marked it. That lets a stale mark
 * be cleared when another item's menu opens without a closing event.
 */
using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.ui.controls.attachedbehaviors
{
    public static class TreeViewItemBehavior
    {
        public static readonly DependencyProperty IsHighlightedWhenContextMenuIsOpenProperty =
            DependencyProperty.RegisterAttached("IsHighlightedWhenContextMenuIsOpen", typeof(bool),
                typeof(TreeViewItemBehavior), new UIPropertyMetadata(false, OnIsHighlightedWhenContextMenuIsOpenChanged));

        /// <summary>
        /// Shared by all items: the one item currently marked and the event args that marked it,
        /// both reset to null when that item's menu closes.
        /// </summary>
        private static TreeViewItem _lastTreeItemWithMenu = null;
        private static ContextMenuEventArgs _lastEvArgs = null;

        public static bool GetIsHighlightedWhenContextMenuIsOpen(TreeViewItem treeViewItem)
        {
            return (bool)treeViewItem.GetValue(IsHighlightedWhenContextMenuIsOpenProperty);
        }

        public static void SetIsHighlightedWhenContextMenuIsOpen(TreeViewItem treeViewItem, bool value)
        {
            treeViewItem.SetValue(IsHighlightedWhenContextMenuIsOpenProperty, value);
        }

        private static void OnIsHighlightedWhenContextMenuIsOpenChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (!(d is TreeViewItem item))
            {
                return;
            }

            if (!(e.NewValue is bool))
            {
                return;
            }

            if ((bool)(e.NewValue))
            {
                item.ContextMenuOpening += (sender, eargs) =>
                {
                    if (sender == item)
                    {
                        //Reset last selected item, in case ContextMenuClosing event is not fired when a new context menu is opened.
                        if (null !=   _lastTreeItemWithMenu && _lastTreeItemWithMenu != item && eargs != _lastEvArgs)
                        {
                          UIElementBehavior.SetIsWhileContextMenuHighlighted(_lastTreeItemWithMenu, false);
                          _lastEvArgs = null;
                          _lastTreeItemWithMenu = null;
                        }

                        // The nearest TreeViewItem at or above the clicked element decides; for a
                        // click on a nested child that is the child, so the parent's handler,
                        // reached by bubbling, marks nothing.
                        TreeViewItem treeViewItem = eargs.OriginalSource is TreeViewItem ? eargs.OriginalSource as TreeViewItem : UiUtil.VisualAncestor<TreeViewItem>(eargs.OriginalSource as DependencyObject);

                        if (treeViewItem == item)
                        {
                            UIElementBehavior.SetIsWhileContextMenuHighlighted(item, true);
                            _lastTreeItemWithMenu = treeViewItem;
                            _lastEvArgs = eargs;
                        }
                    }
                };

                // Unmarks this item on its own closing event, and releases the shared record only
                // if it points at this item.
                item.ContextMenuClosing += (sender, eargs) =>
                {
                    if (sender == item)
                    {
                        UIElementBehavior.SetIsWhileContextMenuHighlighted(item, false);
                    }
                    if (item == _lastTreeItemWithMenu)
                    {
                        _lastTreeItemWithMenu = null;
                        _lastEvArgs = null;
                    }
                };
            }
        }
    }
}
