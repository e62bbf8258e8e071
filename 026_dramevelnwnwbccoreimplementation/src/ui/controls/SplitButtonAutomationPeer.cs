/*
 * Exposes a SplitButton to UI Automation as a split button whose peer itself serves the Invoke,
 * Value, ExpandCollapse and Selection patterns. Each pattern member works on the owner
 * SplitButton: invoking is queued on its dispatcher, the value text comes from it, expanding and
 * collapsing set its IsOpen, and the selection lists children of its open drop-down panel.
 * RaiseExpandCollapseAutomationEvent lets callers report IsOpen changes to automation clients.
 */
using System;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Automation.Peers;
using System.Windows.Automation.Provider;
using System.Windows.Controls;
using System.Windows.Threading;
using System.Collections.Generic;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// The AutomationPeer for the SplitButton class
    /// </summary>
    public class SplitButtonAutomationPeer
         : FrameworkElementAutomationPeer, IInvokeProvider, IValueProvider, IExpandCollapseProvider, ISelectionProvider
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="SplitButtonAutomationPeer"/> class
        /// </summary>
        /// <param name="splitButton">Owner SplitButton</param>
        public SplitButtonAutomationPeer(SplitButton splitButton) : base(splitButton)
        {
        }

        /// <summary>
        /// Gets class, identifying the peer's control type
        /// </summary>
        /// <returns>Type of the control</returns>
        protected override AutomationControlType GetAutomationControlTypeCore()
        {
            // Automation clients see this element as a split button rather than a generic custom
            // control.
            return AutomationControlType.SplitButton;
        }

        /// <summary>
        /// Gets class of SplitButton peer
        /// </summary>
        /// <returns>SplitButton specific name</returns>
        protected override string GetClassNameCore()
        {
            return "SplitButton";
        }

        /// <summary>
        /// Raises the ExpandCollapseState changed event
        /// </summary>
        /// <param name="oldValue">Old ExpandCollapseState value</param>
        /// <param name="newValue">New ExpandCollapseState value</param>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void RaiseExpandCollapseAutomationEvent(bool oldValue, bool newValue)
        {
            // Maps the boolean open states to ExpandCollapseState values; for example, false then
            // true is reported as Collapsed to Expanded. Callers pass IsOpen before and after the
            // change.
            RaisePropertyChangedEvent(
                 ExpandCollapsePatternIdentifiers.ExpandCollapseStateProperty,
                 oldValue ? ExpandCollapseState.Expanded : ExpandCollapseState.Collapsed,
                 newValue ? ExpandCollapseState.Expanded : ExpandCollapseState.Collapsed
                 );
        }

        /// <summary>
        /// Provides appropriate pattern based on the PatternInterface
        /// </summary>
        /// <param name="patternInterface">Info about pattern</param>
        /// <returns>Object matching the pattern</returns>
        public override object GetPattern(PatternInterface patternInterface)
        {
            // The peer implements these four patterns itself, so it returns itself for them and
            // leaves every other pattern to the base peer.
            if (patternInterface == PatternInterface.Invoke)
                return this;
            if (patternInterface == PatternInterface.Value)
                return this;
            if (patternInterface == PatternInterface.ExpandCollapse)
                return this;
            if (patternInterface == PatternInterface.Selection)
                return this;

            return base.GetPattern(patternInterface);
        }

        /// <summary>
        /// Matches InvokeButton so it can be queued through Dispatcher.BeginInvoke; the parameter
        /// is passed as null and not used.
        /// </summary>
        private delegate void InvokeDelegate(object param);

        private void InvokeButton(object param)
        {
            ((SplitButton)Owner).Invoke();
        }

        /// <summary>
        /// A disabled button raises ElementNotEnabledException at once. Otherwise the click is only
        /// queued at Input priority, so this returns before the button acts and exceptions from
        /// SplitButton.Invoke do not reach the automation client.
        /// </summary>
        void IInvokeProvider.Invoke()
        {
            if (false == IsEnabled())
                throw new ElementNotEnabledException();

            Dispatcher.BeginInvoke(DispatcherPriority.Input, new InvokeDelegate(InvokeButton), null);
        }

        void IValueProvider.SetValue(string value)
        {
            // The value is read-only, matching IsReadOnly, so any write throws
            // NotSupportedException.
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
                // The text is whatever the owner's GetValue reports.
                SplitButton sb = ((SplitButton)Owner);
                return sb.GetValue();
            }
        }

        /// <summary>
        /// Collapses a SplitButton
        /// </summary>
        public void Collapse()
        {
            ((SplitButton)Owner).IsOpen = false;
        }

        /// <summary>
        /// Expands a SplitButton
        /// </summary>
        public void Expand()
        {
            ((SplitButton)Owner).IsOpen = true;
        }

        /// <summary>
        /// Returns expand/collapse state of the SplitButton
        /// </summary>
        public ExpandCollapseState ExpandCollapseState
        {
            // Derived only from IsOpen, the same flag that Expand and Collapse set.
            get { return ((SplitButton)Owner).IsOpen ? ExpandCollapseState.Expanded : ExpandCollapseState.Collapsed; }
        }

        bool ISelectionProvider.CanSelectMultiple
        {
            get { return false; }
        }

        IRawElementProviderSimple[] ISelectionProvider.GetSelection()
        {
            
            SplitButton button = (SplitButton)Owner;
            // A disabled or closed button reports an empty array rather than null.
            if (!button.IsEnabled)
                return new IRawElementProviderSimple[0];

            if (!button.IsOpen)
                return new IRawElementProviderSimple[0];

            // Only drop-down content that is a Panel contributes items; any other content gives an
            // empty array.
            Panel panel = button.DropDownContent as Panel;

            List<IRawElementProviderSimple> selectedItems = new List<IRawElementProviderSimple>();

            if (panel != null)
            {
                // Each child of the panel is added, wrapped as a provider through its own
                // automation peer.
                foreach (UIElement item in panel.Children)
                {
                    
                    var automationPeer = UIElementAutomationPeer.CreatePeerForElement(item);
                    selectedItems.Add(ProviderFromPeer(automationPeer));
                }
            }
            return selectedItems.ToArray();
        }

        bool ISelectionProvider.IsSelectionRequired
        {
            // An empty selection is reported as valid.
            get { return false; }
        }
    }
}
