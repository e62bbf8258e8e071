/*
 * Picks a folder image from the NwbcThemes pack resources for a tree node: a workspace image, or
 * an open or closed folder depending on the expanded flag.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media.Imaging;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels
{
    class TreeIconToFolderTypeConverter : IMultiValueConverter
    {
        public Object Convert(Object[] values, Type targetType, Object parameter, CultureInfo culture)
        {
            var ws       = values[0] as WorkspaceNode;
            // values[1] must be a boxed bool, or this cast throws, even for a workspace.
            var expanded = (bool) values[1];

            // The Workspace check comes first, so a workspace shows the same image expanded or
            // not; every call builds a new BitmapImage.
            if (ws is Workspace)
                return new BitmapImage(UiUtil.MakePackUri("NwbcThemes", "ShellIcons/Workspace.png"));

            if (expanded)
                return new BitmapImage(UiUtil.MakePackUri("NwbcThemes", "ShellIcons/Folderopen.png"));

            return new BitmapImage(UiUtil.MakePackUri("NwbcThemes", "ShellIcons/Folder.png"));
        }

        public Object[] ConvertBack(Object value, Type[] targetTypes, Object parameter,
            CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
