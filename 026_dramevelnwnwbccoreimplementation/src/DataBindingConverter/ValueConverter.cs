using System;
using System.Globalization;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    /// <summary>
    /// Typed base of the one-way binding converters: converts a TSource value to TTarget.
    /// A value of another type gives DependencyProperty.UnsetValue (the binding then uses its fallback).
    /// </summary>
    public abstract class ValueConverter<TSource, TTarget> : IValueConverter
    {
        protected abstract TTarget Convert(TSource value, object parameter, CultureInfo culture);

        protected virtual TSource ConvertBack(TTarget value, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }

        object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is TSource || value == null && default(TSource) == null)
            {
                return Convert((TSource)value, parameter, culture);
            }
            return System.Windows.DependencyProperty.UnsetValue;
        }

        object IValueConverter.ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is TTarget || value == null && default(TTarget) == null)
            {
                return ConvertBack((TTarget)value, parameter, culture);
            }
            return System.Windows.DependencyProperty.UnsetValue;
        }
    }
}
