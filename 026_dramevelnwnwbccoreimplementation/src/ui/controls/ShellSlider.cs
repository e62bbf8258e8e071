/*
 * Keeps a second slider value, Value2, that follows Value except while the thumb is dragged, so
 * Value2 only sees settled positions. A drag sets a flag at its start, and Value2 is copied from
 * Value once when the drag completes. Outside drags, each Value change is copied into Value2, and
 * setting Value2 through its property writes back into Value.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    public class ShellSlider : CustomValueSlider
    {
        public delegate void Value2Changedhandler(object sender, RoutedPropertyChangedEventArgs<double> e);

        /// <summary>
        /// True between drag start and drag completion; while it is set, OnValueChanged leaves
        /// Value2 untouched.
        /// </summary>
        private bool _dragging;

        public static readonly DependencyProperty Value2Property = DependencyProperty.RegisterAttached("Value2",
            typeof (double),
            typeof (ShellSlider),
            new FrameworkPropertyMetadata(0d,
                OnValue2Changed,
                CoerceValue2)
        {
            BindsTwoWayByDefault = true
        });

        private static object CoerceValue2(DependencyObject d, object value)
        {
            var s = (ShellSlider) d;
            var newValue = (double) value;
            // Clamps into range: with Minimum 0 and Maximum 10, a value of 15 is stored as 10.
            if (newValue < s.Minimum)
                newValue = s.Minimum;
            if (newValue > s.Maximum)
                newValue = s.Maximum;
            return newValue;
        }

        public event Value2Changedhandler Value2Changed;

        private static void OnValue2Changed(DependencyObject d,
            DependencyPropertyChangedEventArgs e)
        {
            // Re-applies the clamp after a change; Value2Changed is raised only by the property
            // setter, not here.
            d.CoerceValue(Value2Property);
        }

        public double Value2
        {
            get { return (double) GetValue(Value2Property); }
            set
            {
                if (value != Value2)
                {
                    double oldValue = Value2;
                    SetValue(Value2Property, value);
                    if (Value2Changed != null)
                        Value2Changed(this,
                            new RoutedPropertyChangedEventArgs<double>(oldValue,
                                value));
                }
                // Keeps Value in step; the resulting OnValueChanged sets Value2 again, and the
                // equality checks end the loop.
                if (value != Value)
                    SetValue(RangeBase.ValueProperty, value);
            }
        }

        protected override void OnThumbDragStarted(DragStartedEventArgs e)
        {
            _dragging = true;
            base.OnThumbDragStarted(e);
        }

        protected override void OnThumbDragCompleted(DragCompletedEventArgs e)
        {
            _dragging = false;
            // Commits the final drag position in one step, after the flag is cleared.
            Value2 = Value;
            base.OnThumbDragCompleted(e);
        }

        /// <summary>
        /// When this flag is set no valueChanged event is raised! This may avoid additional round trips.
        /// </summary>
        public bool PreventValueChangedEvent { get; set; }

        protected override void OnValueChanged(double oldValue, double newValue)
        {
            if (!_dragging)
                Value2 = Value;
            if (!PreventValueChangedEvent)
            {
                base.OnValueChanged(oldValue, newValue);
            }
        }
    }
}
