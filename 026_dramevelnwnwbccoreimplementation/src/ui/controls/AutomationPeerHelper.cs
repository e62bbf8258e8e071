/*
 * Asks WPF for the automation peer of an element and casts it to the requested peer type, giving
 * null on type mismatch.
 */
using System.Windows;
using System.Windows.Automation.Peers;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    internal static class AutomationPeerHelper
    {
        internal static TPeerType CreatePeerFromElement<TPeerType>(UIElement element) where TPeerType : AutomationPeer
        {
            return UIElementAutomationPeer.CreatePeerForElement(element) as TPeerType;
        }
    }
}
