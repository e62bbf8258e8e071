/*
 * Multi-binding form of the canvas type check. It scans the bound values in order and returns true
 * at the first CanvasAppType that maps to the configured CanvasType.
 */
using dramevel.nw.nwbc.model.api.runtime;
using System;
using System.Windows;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class CanvasAppTypesToBool : IMultiValueConverter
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
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            for (int i = 0; i < values.Length; i++)
            {
                // An unset value met before any match ends the scan with false, so values after it
                // are never looked at.
                if (values[i] == DependencyProperty.UnsetValue)
                {
                    return false;
                }

                var canvasAppType = (CanvasAppType)values[i];
                var type = nwbc.model.api.Enums.ToCanvasType(canvasAppType);
                if (type == _canvasType)
                {
                    return true;
                }
            }

            // Also reached when the values array is empty.
            return false;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter,
                   System.Globalization.CultureInfo culture)
        {
            // Only one-way binding is supported, so converting back throws.
            throw new NotImplementedException();
        }
    }
}
