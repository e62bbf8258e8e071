/*
 * Exposes a DropDownButton to UI Automation as a menu item whose class name and localized control
 * type are both MenuButton. It answers the ExpandCollapse, Value, Selection and Invoke patterns
 * itself and leaves other patterns to the base peer. Expand and Collapse set the owner's IsOpen,
 * Value reads the owner's GetValue text and Invoke calls the owner's OnClick. The selection lists
 * providers for the children of the owner's DropDownContent when that content is a Panel.
 */
using System;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Automation.Peers;
using System.Windows.Automation.Provider;
using dramevel.nw.nwbc.core.implementation.ui.windows.CustomChrome;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    public class DropDownButtonAutomationPeer : FrameworkElementAutomationPeer, IValueProvider, IExpandCollapseProvider,
        ISelectionProvider, IInvokeProvider
    {
        public DropDownButtonAutomationPeer(DropDownButton dropdownButton) : base(dropdownButton) { }

        protected override AutomationControlType GetAutomationControlTypeCore()
        {
            CustomChromeWindow win = UiUtil.Ancestor<CustomChromeWindow>(this.Owner);

            return AutomationControlType.MenuItem; 
        }
        protected override string GetClassNameCore() { return "MenuButton"; }
        protected override string GetLocalizedControlTypeCore() { return "MenuButton"; }

        /// <summary>
        /// Maps the old and new open flags to ExpandCollapseState values, true meaning Expanded,
        /// and raises the property-changed event for that state.
        /// </summary>
        internal void RaiseExpandCollapseAutomationEvent(bool oldValue, bool newValue)
        {
            RaisePropertyChangedEvent(ExpandCollapsePatternIdentifiers.ExpandCollapseStateProperty, oldValue ? ExpandCollapseState.Expanded : ExpandCollapseState.Collapsed, newValue ? ExpandCollapseState.Expanded : ExpandCollapseState.Collapsed);
        }

        public override object GetPattern(PatternInterface patternInterface)
        {
            if (patternInterface == PatternInterface.ExpandCollapse)
            {
                return this;
            }
            else if (patternInterface == PatternInterface.Value)
            {
                return this;
            }
            else if (patternInterface == PatternInterface.Selection)
                return this;
            else if (patternInterface == PatternInterface.Invoke)
                return this;
            return base.GetPattern(patternInterface);
        }

        #region IValueProvider Members
        /// <summary>
        /// The value is read-only: IsReadOnly reports true and SetValue always throws
        /// NotSupportedException.
        /// </summary>
        void IValueProvider.SetValue(string value)
        {
            throw new System.NotSupportedException();
        }

        bool IValueProvider.IsReadOnly
        {
            get { return true; }
        }

        string IValueProvider.Value
        {
            get
            {
                DropDownButton dropdownButton = (DropDownButton)this.Owner;
                return dropdownButton.GetValue();
            }
        }

        #endregion

        #region IExpandCollapseProvider Members

        /// <summary>
        /// Collapse and Expand act only by setting the owner's IsOpen, and ExpandCollapseState
        /// reads that same flag back.
        /// </summary>
        public void Collapse()
        {
            DropDownButton dropdownButton = (DropDownButton)this.Owner;
            dropdownButton.IsOpen = false;
        }

        public void Expand()
        {
            DropDownButton dropdownButton = (DropDownButton)this.Owner;
            dropdownButton.IsOpen = true;
        }

        public ExpandCollapseState ExpandCollapseState
        {
            get
            {
                DropDownButton dropdownButton = (DropDownButton)this.Owner;
                return (dropdownButton.IsOpen ? ExpandCollapseState.Expanded : ExpandCollapseState.Collapsed);
            }
        }

        #endregion

        #region IInvokeProvider Members

        /// <summary>
        /// Invoke runs the owner's click action through OnClick without changing IsOpen here.
        /// </summary>
        public void Invoke()
        {
            DropDownButton dropdownButton = (DropDownButton)this.Owner;
            dropdownButton.OnClick();
        }

        #endregion

        #region ISelectionProvider Members

        bool ISelectionProvider.CanSelectMultiple
        {
            get { return false; }
        }

        /// <summary>
        /// Returns an empty array when the owner is disabled or closed, or when DropDownContent is
        /// not a Panel. Otherwise it returns one provider per child in Children order, so an open
        /// panel of four items yields four entries.
        /// </summary>
        IRawElementProviderSimple[] ISelectionProvider.GetSelection()
        {
            DropDownButton owner = this.Owner as DropDownButton;
            if (!owner.IsEnabled)
            {
                return new IRawElementProviderSimple[] { };
            }

            if (!owner.IsOpen)
            {
                return new IRawElementProviderSimple[] { };
            }

            Panel panel = owner.DropDownContent as Panel;
            System.Collections.Generic.List<IRawElementProviderSimple> ie = new System.Collections.Generic.List<IRawElementProviderSimple>();
            if (panel != null)
            {
                foreach (UIElement child in panel.Children)
                { 
                    AutomationPeer childPeer = UIElementAutomationPeer.CreatePeerForElement(child);
                    ie.Add(this.ProviderFromPeer(childPeer));
                }
            }

            return ie.ToArray();
        }

        bool ISelectionProvider.IsSelectionRequired
        {
            get { return false; }
        }

        #endregion
    }
}
