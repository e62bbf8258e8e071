/*
 * Returns true when the bound CanvasAppType maps through Enums.ToCanvasType to the CanvasType set
 * on the converter, and false otherwise. The conversion works in one direction only.
 */
using dramevel.nw.nwbc.model.api.runtime;
using System;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class CanvasAppTypeToBool : IValueConverter
    {
        private CanvasType _canvasType;

        /// <summary>
        /// defines the canvas type to check
        /// </summary>
        public CanvasType CanvasType
        {
            get { return _canvasType; }
            set { _canvasType = value; }
        }

        /// <summary>
        /// converts node parameter to boolean
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Any exception is caught and returned as false instead of breaking the binding, for
            // example a value that is not a boxed CanvasAppType or a failure inside ToCanvasType.
            try
            {
                // If CanvasType is left at none, the result is always false and the value is never
                // cast or mapped.
                if (_canvasType == CanvasType.none)
                {
                    return false;
                }

                var canvasAppType = (CanvasAppType)value;
                var type = nwbc.model.api.Enums.ToCanvasType(canvasAppType);
                if (type == _canvasType)
                {
                    return true;
                }
                return false;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
