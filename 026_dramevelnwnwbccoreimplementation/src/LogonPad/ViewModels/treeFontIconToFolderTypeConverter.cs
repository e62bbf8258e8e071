/*
 * Turns a tree node and its expanded flag into the one-character string of a font icon glyph,
 * either a workspace icon or an open or closed folder icon.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.uiutil.implementation.FontIcons;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels
{
    class TreeFontIconToFolderTypeConverter : IMultiValueConverter
    {
        public Object Convert(Object[] values, Type targetType, Object parameter, CultureInfo culture)
        {
            var ws = values[0] as WorkspaceNode;
            // values[1] must be a boxed bool, or this cast throws.
            var expanded = (bool)values[1];

            FontIcon icon;

            // A Workspace gets its icon whatever the expanded flag is; a null or other node falls
            // through to the expanded check.
            if (ws is Workspace)
                icon = FontIcon.FolderWorkspace;
            else if (expanded)
                icon = FontIcon.FolderOpened;
            else
                icon = FontIcon.FolderClosed;

            // The enum value is used as a Unicode code point, so the result may be a surrogate
            // pair above U+FFFF.
            int codePoint = System.Convert.ToInt32(icon);
            return char.ConvertFromUtf32(codePoint);
        }

        public Object[] ConvertBack(Object value, Type[] targetTypes, Object parameter,
            CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
