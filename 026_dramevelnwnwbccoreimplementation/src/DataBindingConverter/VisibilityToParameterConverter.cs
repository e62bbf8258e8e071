using System;
using System.Windows;
using System.ComponentModel;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    /// <summary>
    /// Turns a Visibility into a member of the binding's target enumeration, but only when the
    /// Visibility equals VisibilityToComapeWith.
    /// </summary>
    class VisibilityToParameterConverter : IValueConverter
    {
        private Visibility _visibilityToComapeWith = Visibility.Collapsed;

        /// <summary>
        /// Defaults to Collapsed, so without a setting the parameter value is produced only while
        /// the source is collapsed.
        /// </summary>
        public Visibility VisibilityToComapeWith
        {
            get { return this._visibilityToComapeWith; }
            set { this._visibilityToComapeWith = value; }
        }

        /// <summary>
        /// Converter function
        /// </summary>
        /// <param name="value">the incoming visibility which is compared with VisibilityToComapeWith</param>
        /// <param name="targetType">The targetType of the result. It's supposed to be an enumeration. </param>
        /// <param name="parameter">an enumeration member name represented as a string</param>
        /// <param name="culture">not used</param>
        /// <returns>an enumeration (or null if the visibility doesn't match or conversion fails)</returns>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                // A non-Visibility value or a non-string parameter throws here, and the catch
                // turns that into null.
                Visibility visibilityState = (Visibility)value;
                String enumNameToConvert = (string)parameter;

                bool compareResult = visibilityState == this._visibilityToComapeWith;
                
                if (compareResult)
                {
                    // The enum member is looked up by name through the target type's
                    // TypeConverter, invariant culture, so the parameter must be spelled as the
                    // member name.
                    TypeConverter converter = TypeDescriptor.GetConverter(targetType);
                    if (converter != null)
                    {
                        object enumValue = converter.ConvertFromInvariantString(enumNameToConvert);
                        if (enumValue != null)
                        {
                            return enumValue;
                        }
                    }
                }   

                // Null is returned both when the Visibility does not match and when the name
                // cannot be resolved.
                return null;
            }
            // Conversion error, just return null.
            catch (System.Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Not supported.
        /// </summary>
        /// <param name="value">not used</param>
        /// <param name="targetType">not used</param>
        /// <param name="parameter">not used</param>
        /// <param name="culture">not used</param>
        /// <returns>null</returns>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
