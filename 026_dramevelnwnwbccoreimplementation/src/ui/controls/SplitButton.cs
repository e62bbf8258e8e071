using System;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Represents an SplitButton implementation used in the shell HeaderBar
    /// </summary>
    [TemplatePart(Name = PART_ActionButton, Type = typeof(Button))]
    public class SplitButton : DropDownButton
    {
        private const string PART_ActionButton = "PART_ActionButton";
        private const string PART_ToggleButton = "PART_ToggleButton";

        private ToggleButton _toggleButton;

        /// <summary>
        /// Lets a style keyed by SplitButton apply instead of the style inherited from
        /// DropDownButton.
        /// </summary>
        static SplitButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(SplitButton),
                     new FrameworkPropertyMetadata(typeof(SplitButton)));
        }

        /// <summary>
        /// Sets the DropDownButton togglebutton property
        /// </summary>
        internal ToggleButton ToggleButton
        {
            get
            {
                return _toggleButton;
            }
            set
            {
                _toggleButton = value;
            }
        }

        /// <summary>
        /// Raises Closed even if IsOpen was already false. Focus returns to the button after mouse
        /// capture is released.
        /// </summary>
        protected override void CloseDropDown()
        {
            if (IsOpen)
            {
                IsOpen = false;
            }
            this.ReleaseMouseCapture();

            RaiseRoutedEvent(ClosedEvent);

            this.Focus();

            isOpenByKeyBoard = false;
        }

        /// <summary>
        /// To invoke automation events we have to have a reference to the template controls.
        /// We can simply implement this in the OnApplyTemplate
        /// </summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // GetValue reads Button.Content, so the template must supply PART_ActionButton as a
            // Button unless Command is a RoutedUICommand.
            Button = GetTemplateChild(PART_ActionButton) as Button;
            ToggleButton = GetTemplateChild(PART_ToggleButton) as ToggleButton;
        }

        /// <summary>
        /// Helper code that invokes the automation event
        /// </summary>
        internal void Invoke()
        {
            // The click runs before the automation event. The peer is created only when some
            // client is listening for Invoke.
            OnClick();

            if (AutomationPeer.ListenerExists(AutomationEvents.InvokePatternOnInvoked))
            {
                AutomationPeerHelper.CreatePeerFromElement<SplitButtonAutomationPeer>
                    (this).RaiseAutomationEvent(AutomationEvents.InvokePatternOnInvoked);
            }
        }

        /// <summary>
        /// Gets the string value of the button for exposure
        /// to command language.  Attempts to provide the text
        /// value found in the RoutedUICommand.Text field or
        /// in the content of the button.
        /// </summary>
        /// <returns>String of the text expression on the button.</returns>
        internal string GetValue()
        {
            // The text of a RoutedUICommand takes precedence over the content. Other command types
            // fall back to the content's ToString.
            if (Command != null && Command is RoutedUICommand)
            {
                return (Command as RoutedUICommand).Text;
            }
            if (Button.Content != null)
            {
                return Button.Content.ToString();
            }
            return string.Empty;
        }

        /// <summary>
        /// Implement the OnCreateAutomationPeer method in order to return automation peer.
        /// </summary>
        protected override AutomationPeer OnCreateAutomationPeer()
        {
            return new SplitButtonAutomationPeer(this);
        }

        protected override void OnIsOpenChanged(bool oldValue, bool newValue)
        {
            base.OnIsOpenChanged(oldValue, newValue);
            // FromElement gives null until an automation client has asked for a peer. In that case
            // no expand/collapse event is raised.
            var automationPeer = UIElementAutomationPeer.FromElement(this) as SplitButtonAutomationPeer;

            if (automationPeer != null)
            {
                automationPeer.RaiseExpandCollapseAutomationEvent(oldValue, newValue);
            }
        }
    }
}
