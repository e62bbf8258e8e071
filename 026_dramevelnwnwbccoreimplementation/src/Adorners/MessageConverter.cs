/*
 * Turns a message text and an optional icon path, given as multi-binding values, into inline text
 * content. When values[1] is present and passes IsSet, a 16 by 16 image wrapped in an
 * InlineUIContainer goes first and is centered on the text line, and a Run with the text always
 * follows. Only the forward direction is supported.
 */
using System;
using System.Windows.Data;
using System.Globalization;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows;
using dramevel.nw.nwbc.core.implementation.ui.controls;
using dramevel.nw.nwbc.util;
using InlineUIContainer = System.Windows.Documents.InlineUIContainer;
using Image = dramevel.nw.nwbc.core.implementation.ui.controls.Image;

namespace dramevel.nw.nwbc.core.implementation.Adorners
{
    public class MessageConverter : IMultiValueConverter
    {
        /// <summary>
        /// For values {"Saved", "ok.png"} the result is the image and then Run "Saved"; with only
        /// {"Saved"}, iconsource stays null and the result is just the Run.
        /// </summary>
        public Object Convert(Object[] values, Type targetType, Object parameter, CultureInfo culture)
        {
            string msg = values[0] as string;
            string iconsource = null;
            if (values.Length > 1)
                iconsource = values[1] as string;
            InlinesCollection collection = new InlinesCollection();
            if (iconsource.IsSet())
            {
                Image imageControl = new Image()
                {
                    RelativeSource = iconsource,
                    VerticalAlignment = VerticalAlignment.Center,
                    Width = 16,
                    Height = 16,
                    StretchDirection = System.Windows.Controls.StretchDirection.Both,
                    HorizontalAlignment = HorizontalAlignment.Center,
                    Stretch = Stretch.None,
                    Margin = new Thickness(0, 0, 3, 2)
                };
                InlineUIContainer iu = new InlineUIContainer(imageControl);
                // Centering on the baseline lines the 16 pixel icon up with the middle of the text
                // instead of letting it sit on the baseline.
                iu.BaselineAlignment = BaselineAlignment.Center;
                collection.Add(iu);
            }
            collection.Add(new Run(msg));             
            return collection;
        }

        /// <summary>
        /// This converter is one-way, so any binding that writes back through it ends up here.
        /// </summary>
        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new Exception("The method or operation is not implemented.");
        }
    }
}
