using System;
using System.Windows.Data;

using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    /// <summary>
    /// Converter that does a numerical calculation for a given value.
    /// The operation has to be specified via the (user-defined) Operator property.
    /// <seealso cref="dramevel.nw.nwbc.core.implementation.DataBindingConverter.MathValueConverter.Operator"/>
    /// The result can never be less then 0.
    /// </summary>
    class MathValueConverter : IValueConverter, IMultiValueConverter
    {
        /// <summary>
        /// Defaults: subtract 0, which only clamps negatives to 0.
        /// </summary>
        public double _rightOperand = 0.0;
        private string _operator = "-";

        public string Operator
        {
            get { return _operator; }
            set { _operator = value; }
        }

        public double RightOperand
        {
            get { return _rightOperand; }
            set { _rightOperand = value; }
        }

        /// <summary>
        /// Does the conversion from a given value to a result defined by the user (see Operator, RightOperand)
        /// </summary>
        /// <param name="value">the incoming value which is the lefthand operand</param>
        /// <param name="targetType">not used</param>
        /// <param name="parameter">not used</param>
        /// <param name="culture">not used</param>
        /// <returns>The result of a calculation with the given value</returns>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            double leftOperand;
            try
            {
                // Only InvalidCastException is caught, so a string that is not a number throws
                // FormatException to the binding.
                leftOperand = System.Convert.ToDouble(value);
            }
            catch (InvalidCastException ice)
            {
                Log.LogException(ice, "DataBindingConverter.MathValueConevrter - 'try to convert DataBinding value to double.' ");
                // On failure the original value goes through unchanged and is not clamped.
                return value;
            }

            switch (_operator)
            {
                case "+":
                    leftOperand = leftOperand + _rightOperand;
                    break;
                case "-":
                    leftOperand = leftOperand - _rightOperand;
                    break;
                case "*":
                    leftOperand = leftOperand * _rightOperand;
                    break;
                case "/":
                    // Dividing by a RightOperand of 0 gives infinity or NaN, no exception; NaN is
                    // not below 0, so it is returned.
                    leftOperand = leftOperand / _rightOperand;
                    break;
                default:
                    // An unknown operator returns the input unchanged, not clamped.
                    return value;
            }

            // Clamped to 0, e.g. 30 - 50 gives 0.0.
            return  (leftOperand < 0) ? 0.0 : leftOperand;
        }

        /// <summary>
        /// Not supported.
        /// </summary>
        /// <param name="value">not used</param>
        /// <param name="targetType">not used</param>
        /// <param name="parameter">not used</param>
        /// <param name="culture">not used</param>
        /// <returns>throws System.Exception</returns>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new System.Exception("The method or operation is not implemented.");
        }

        /// <summary>
        /// Does the conversion from two given values to a result defined by the user (see Operator, RightOperand)
        /// </summary>
        /// <param name="values">the incoming values, first is the left operand, second is the right</param>
        /// <param name="targetType">not used</param>
        /// <param name="parameter">not used</param>
        /// <param name="culture">not used</param>
        /// <returns>The result of a calculation with the given values and its operator</returns>
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            double result;
            try
            {
                // Both values are converted to double; unset values throw here and are caught below.
                double first = System.Convert.ToDouble(values[0]);
                double second = System.Convert.ToDouble(values[1]);

                switch (_operator)
                {
                    case "+":
                        // RightOperand is applied after both values, e.g. 100 - 20 - 10 = 70.
                        result = first + second + _rightOperand;
                        break;
                    case "-":
                        result = first - second - _rightOperand;
                        break;
                    case "*":
                        // With the default RightOperand of 0, "*" always gives 0.
                        result = first * second * _rightOperand;
                        break;
                    case "/":
                        result = first / second / _rightOperand;
                        break;
                    default:
                        // An unknown operator falls back to subtraction and returns before the
                        // clamp, so it may be negative.
                        return first - second - _rightOperand;
                }
            }
            catch (System.Exception e)
            {
                DebugUtil.IgnoreException(e, "Conversion failed: " + values);
                return 0.0;
            }

            // NaN fails >= 0 and becomes 0.0 here, unlike the single-value overload.
            return  (result >= 0) ? result : 0.0;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new System.Exception("The method or operation is not implemented.");
        }
    }
}
