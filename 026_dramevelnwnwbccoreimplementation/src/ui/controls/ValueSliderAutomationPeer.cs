/*
 * UI Automation peer for CustomValueSlider that reports it as a slider and adds the Value pattern
 * to the range behaviour inherited from RangeBaseAutomationPeer. Reads go to the owner's
 * GetCustomValue and IsEnabled; writes parse the string, check it against Minimum and Maximum and
 * assign Value, logging instead of throwing on bad input.
 */
using System;
using System.Windows;
using System.Windows.Automation.Peers;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    public class ValueSliderAutomationPeer : RangeBaseAutomationPeer, System.Windows.Automation.Provider.IValueProvider
    {
        [System.Runtime.TargetedPatchingOptOut("Performance critical to inline this type of method across NGen image boundaries")]
        public ValueSliderAutomationPeer(CustomValueSlider owner) : base(owner)
        {

        }

        protected override AutomationControlType GetAutomationControlTypeCore()
        {
            return AutomationControlType.Slider;
        }

        protected override string GetClassNameCore()
        {
            return "Slider";
        }

        /// <summary>
        /// Value requests return this peer as the IValueProvider; every other pattern, such as
        /// RangeValue, is resolved by the base class.
        /// </summary>
        public override object GetPattern(PatternInterface patternInterface)
        {
            switch (patternInterface)
            {
                case PatternInterface.Value:
                    return this;
                default:
                    return base.GetPattern(patternInterface);
            }
        }

        protected override Point GetClickablePointCore()
        {
            // NaN coordinates report that the slider has no clickable point.
            return new Point(double.NaN, double.NaN);
        }

        void System.Windows.Automation.Provider.IValueProvider.SetValue(string value)
        {
            try
            {
                // Parsing uses the current culture; a malformed string throws here and ends in the
                // catch below, leaving the slider unchanged.
                double val = Convert.ToDouble(value);

                CustomValueSlider slider = (CustomValueSlider)Owner;

                // Both bounds are inclusive: with Minimum 0 and Maximum 10, "10" is accepted and
                // "10.5" is rejected.
                if (val < slider.Minimum || val > slider.Maximum)
                {
                    throw new ArgumentOutOfRangeException("val");
                }
                else
                {
                    slider.Value = val;
                }
            }
            catch (Exception e)
            {
                Log.LogException(e, "CustomValueSlider SetValue");
            }

        }

        string System.Windows.Automation.Provider.IValueProvider.Value
        {
            get
            {
                CustomValueSlider slider = (CustomValueSlider)Owner;
                return slider.GetCustomValue();
            }
        }

        bool System.Windows.Automation.Provider.IValueProvider.IsReadOnly
        {
            get
            {
                // A disabled slider is reported as read-only.
                CustomValueSlider slider = (CustomValueSlider)Owner;
                return !slider.IsEnabled;
            }
        }
    }
}
