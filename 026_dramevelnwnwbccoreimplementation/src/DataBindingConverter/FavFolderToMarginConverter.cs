/*
 * Indents a favorites folder according to its depth. The converter parameter gives the indent per
 * level, and the left margin is that step multiplied by the number of ancestors above the folder.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using dramevel.nw.nwbc.runtime.implementation.favorites;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class FavFolderToMarginConverter : IValueConverter
    {

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            double margin = 0;

            IFolder folder = value as IFolder;
            if (folder != null) // do nothing if folder is null (i.e. have no margin)
            {
                // The parameter is parsed with the invariant culture, so "16" or "12.5" parse the
                // same under any UI culture. A null parameter throws here.
                double marginInc = (double)(new DoubleConverter().ConvertFromInvariantString(parameter.ToString()));
                IFolder parentFolder;

                // Counts ancestors by walking Parent links until null. With a step of 16, a folder
                // with a parent and a grandparent gets 32, and a folder whose Parent is null gets
                // 0.
                for (parentFolder = folder.Parent; parentFolder != null; parentFolder = parentFolder.Parent)
                {
                    margin += marginInc;
                }
            }

            return new Thickness(margin, 0, 0, 0);
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new Exception("The method or operation is not implemented.");
        }
    }
}
