/*
 * Holds a reflection-based comparer that sorts connection records by the text of a named property.
 * It also holds two one-way WPF converters that turn a Visibility into a horizontal alignment or a
 * width.
 */
using System;
using System.Collections;
using System.Windows;
using System.Windows.Data;
using dramevel.nw.nwbc.core.implementation.LogonPad.Models;
using dramevel.nw.nwbc.util.trace;
using ConnectionType = dramevel.nw.nwbc.model.api.runtime.ConnectionType;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.Views;

/// <summary>
/// Sorts GUI entries alphabetically.
/// </summary>
internal sealed class GuiStringComparer : IComparer
{
    private readonly bool _ascending;
    private readonly string _selector;

    // === CONSTRUCTION ===

    public GuiStringComparer(bool ascending, string selector)
    {
        _ascending = ascending;
        _selector = selector;
    }

    /// <summary>
    /// Casts both arguments to ConnectionRecord, reads the property named by the selector and
    /// compares its string form ordinally. A missing property or null value gives null, which sorts
    /// before any text, and any exception is logged and reported as equal. Example: "ABC" against
    /// "ABD" gives -1 ascending and 1 descending.
    /// </summary>
    public int Compare(object a, object b)
    {
        try
        {
            var aString = ((ConnectionRecord)a).GetType().GetProperty(_selector)?.GetValue(a)?.ToString();
            var bString = ((ConnectionRecord)b).GetType().GetProperty(_selector)?.GetValue(b)?.ToString();

            var comResult = string.CompareOrdinal(aString, bString);
            // The result is clamped to -1, 0 or 1 before the sign is flipped for descending order.
            if (comResult > 0) comResult = 1;
            if (comResult < 0) comResult = -1;

            return _ascending ? comResult : comResult * -1;
        }
        catch (Exception e)
        {
            Log.LogException(e, "Sorting connection records in Systemselector failed.");
            return 0;
        }
    }
}

internal class VisibilityToHorizontalAlignmentConverter : IValueConverter
{
    /// <summary>
    /// Visible stretches the element; Hidden, Collapsed, null or an unset value align it right.
    /// </summary>
    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
        if (value != DependencyProperty.UnsetValue && value != null)
            return ((Visibility)value == Visibility.Visible)
                ? HorizontalAlignment.Stretch
                : HorizontalAlignment.Right;

        return HorizontalAlignment.Right;
    }

    public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
        throw new NotSupportedException();
    }
}

internal class VisibilityToWidthConverter : IValueConverter
{
    /// <summary>
    /// Visible yields NaN, which WPF treats as automatic width. Any other Visibility yields a fixed
    /// 150, while null or an unset value yields NaN.
    /// </summary>
    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
        if (value != DependencyProperty.UnsetValue && value != null)
            return ((Visibility)value == Visibility.Visible)
                ? (object)double.NaN
                : 150d;

        return double.NaN;
    }

    public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
        throw new NotSupportedException();
    }
}
