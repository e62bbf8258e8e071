/*
 * Chooses a resize cursor for a corner grip. The converter parameter names a CursorType member,
 * and under right-to-left flow the two diagonal cursors swap so the arrow matches the mirrored
 * corner.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class FlowDirectionToCursorConverter : IValueConverter
    {

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            FlowDirection fDirection = (FlowDirection)value;

            // Enum.Parse here is case-sensitive. It throws for a name that is not a CursorType
            // member or for a null parameter.
            CursorType cType = (CursorType)(Enum.Parse(typeof(CursorType), (string)parameter));

            // For any name other than the two diagonals, the parsed enum value itself is returned
            // rather than a Cursor object.
            object cursor = cType;

            if (fDirection == FlowDirection.RightToLeft)
            {
                switch (cType)
                {
                    // In a right-to-left layout the visual corner is mirrored, so SizeNESW maps to
                    // the NWSE cursor and SizeNWSE maps to the NESW cursor.
                    case CursorType.SizeNESW:
                        cursor = Cursors.SizeNWSE;
                        break;
                    case CursorType.SizeNWSE:
                        cursor = Cursors.SizeNESW;
                        break;
                    default:
                        break;
                }
            }
            else
            {
                switch (cType)
                {
                    case CursorType.SizeNESW:
                        cursor = Cursors.SizeNESW;
                        break;
                    case CursorType.SizeNWSE:
                        cursor = Cursors.SizeNWSE;
                        break;
                    default:
                        break;
                }
            }

            return cursor;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
