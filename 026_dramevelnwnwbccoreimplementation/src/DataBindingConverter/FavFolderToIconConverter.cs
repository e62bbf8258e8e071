/*
 * Picks the icon for a favorites folder. The root favorites folder gets a star drawn from a
 * geometry resource, and other folders get the shared folder resource. A null value, or a missing
 * resource, gives null, so no icon is shown.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class FavFolderToIconConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value != null)  
            {
                // The root is recognized by reference equality with the favorites manager's root
                // folder. If the star geometry resource is missing, the root falls through to the
                // ordinary folder icon.
                if (value == App.Current.FavoritesManager.RootFavFolder  // show Star for root favorite folder
                    && Application.Current.Resources.Contains("FovoriteStar"))
                {
                    // The fill and outline brushes are read from the icon theme with `as`, so a
                    // missing or non-brush resource becomes null inside the drawing. A new
                    // DrawingBrush is built on each call.
                    Brush foregroundBrushInIconTheme = Application.Current.Resources["sapPictogramBrandColor"] as Brush;
                    Brush backgroundBrushInIconTheme = Application.Current.Resources["sapPictogramDarkColor"] as Brush;
                    DrawingBrush brush = new DrawingBrush(new System.Windows.Media.GeometryDrawing(
                                                            foregroundBrushInIconTheme,
                                                            new System.Windows.Media.Pen(backgroundBrushInIconTheme, 1), 
                                                            Application.Current.Resources["FovoriteStar"] as System.Windows.Media.Geometry));
                    return brush;
                }
                else if (Application.Current.Resources.Contains("folderfile16x16"))
                {
                    // The resource is returned as stored, without checking its type.
                    return Application.Current.Resources["folderfile16x16"];
                }
            }

            return null;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new Exception("The method or operation is not implemented.");
        }

    }
}
