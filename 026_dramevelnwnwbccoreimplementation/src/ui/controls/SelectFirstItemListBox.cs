using System;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.uiutil.api;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// This ListBox will change the selected item if there is a KeyDown event to which no item inside the listbox feels responsible for.
    /// 
    /// This will affect all user interactions, where the desired behaviour as specified by XAML styles and templates dont lead to the expected result.
    /// </summary>
    public class SelectFirstItemListBox : ListBox
    {
        /// <summary>
        /// Holds the last item passed to IsItemItsOwnContainerOverride. GetContainerForItemOverride
        /// relies on being called right after it for the same item.
        /// </summary>
        private Object initItem;

        public SelectFirstItemListBox()
        {
            ItemContainerGenerator.StatusChanged += new EventHandler(ItemContainerGeneratorOnStatusChanged);
            PreviewGotKeyboardFocus += SelectFirstItemListBox_PreviewGotKeyboardFocus;
        }

        // NaviTreeViewModel items are not their own container, they get one generated
        protected override bool IsItemItsOwnContainerOverride(object item)
        {
            // Any item that is not a NaviTreeViewModel is used as its own container.
            bool result = !(item is NaviTreeViewModel);
            initItem = item; //keep the initial item incase we need to wrapper it
            return result;
        }

        /// <summary>
        /// Special case: Keyboard.Focus method goes through in unexpected order and may not cause the initial focused element to be annotated for the FocusedElement AccessibleProperty!
        /// In this case, we try to circumvent this problem by one extra call after a little delay.
        /// </summary>
        private void SelectFirstItemListBox_PreviewGotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // Only while Left is held: focus entering the list is cancelled, and focus is sent to
            // the selected item's container instead.
            if (Keyboard.IsKeyDown(Key.Left))
            {
                try
                {
                    // With no selection, no container is found and focus goes ahead unchanged.
                    ListBoxItem lbi = ItemContainerGenerator.ContainerFromIndex(SelectedIndex) as ListBoxItem;
                    if (null != lbi && !lbi.IsFocused && !lbi.IsKeyboardFocused)
                    {
                        //This prevents the keyboardFocus on root node.
                        e.Handled = true;
                        // The focus call is queued through UI.Thread.BeginRun with 20 as the delay
                        // argument, so it runs after the current focus change.
                        UI.Thread.BeginRun( new Task(delegate(TaskState aTaskState, object[] args)
                        {
                            Keyboard.Focus(lbi);
                        }),
                        20,
                        "Delay focus correction");
                    }
                }
                catch (Exception exception)
                {
                    Log.LogException(exception, "Failed to focus ListItem");
                }
            }
            else
            {
                // Without Left held, the focus change is never cancelled.
                e.Handled = false;
            }
            
        }

        // Wrap index page item with ExpandableListBoxItem rather than just 'ListBoxItem'
        // We need ExpandableListBoxItem to set the margin stylesetter value correctly
        protected override DependencyObject GetContainerForItemOverride()
        {
            // initItem could be NaviTreeViewModel or NaviTreeViewModel sub
            NaviTreeViewModel navModel = initItem as NaviTreeViewModel;
            // Only items with children get an ExpandableListBoxItem. Leaves get the base
            // container.
            if (null != navModel && navModel.HasChildren)
            {
                ExpandableListBoxItem container = new ExpandableListBoxItem(navModel);
                container.DataContext = navModel;
                return container;
            }
            return base.GetContainerForItemOverride();
        }

        // The container generator for the TreeView changes it's status.
        private void ItemContainerGeneratorOnStatusChanged(Object sender, EventArgs e)
        {
            // This fires on every status change, but containers can only be looked up once
            // generation has finished.
            if (ItemContainerGenerator.Status == System.Windows.Controls.Primitives.GeneratorStatus.ContainersGenerated)
            {
                // With no selection, the first item is used.
                int index = SelectedIndex;
                if (index < 0)
                {
                    index = 0;
                }

                if (index >= 0)
                {
                    ListBoxItem item = ItemContainerGenerator.ContainerFromIndex(index) as ListBoxItem;
                    // Focus moves into the list only if Right is held at the moment generation
                    // completes.
                    if (null != item && Keyboard.IsKeyDown(Key.Right))
                    {
                        Keyboard.Focus(item);
                    }
                }
            }
        }

        protected override AutomationPeer OnCreateAutomationPeer()
        {
            return new SelectFirstItemListBoxAutomationPeer(this);
        }
    }

    public class SelectFirstItemListBoxAutomationPeer : ListBoxAutomationPeer
    {
        public SelectFirstItemListBoxAutomationPeer(SelectFirstItemListBox owner)
           : base(owner)
        { }

        protected override ItemAutomationPeer CreateItemAutomationPeer(object item)
        {
            return new FirstListBoxItemAutomationPeer(item, this);
        }

        protected override string GetClassNameCore()
        {
            // The class name is reported as TreeView, while the control type is reported as List.
            return "TreeView";
        }

        protected override AutomationControlType GetAutomationControlTypeCore()
        {
            return AutomationControlType.List;
        }
    }
}
