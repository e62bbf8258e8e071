/*
 * A WPF slider that hands UI Automation a ValueSliderAutomationPeer and can render its value with
 * a text suffix.
 */
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows;
using System.Diagnostics.CodeAnalysis;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    public class CustomValueSlider : Slider
    {
        #region overrides

        protected override AutomationPeer OnCreateAutomationPeer()
        {
            return new ValueSliderAutomationPeer(this);
        }

        #endregion

        #region Di*

        public string AppendString { get; set; }

        /// <summary>
        /// Joins Value and AppendString with one space, so 5 and "%" give "5 %"; a null
        /// AppendString gives "5 " with the trailing space.
        /// </summary>
        public string GetCustomValue()
        {
            return this.Value + " " + AppendString;
        }

        #endregion
    }
}
