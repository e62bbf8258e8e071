using System;
using System.Windows;
using System.Windows.Data;

using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    /// <summary>
    /// values[0] is not read.
    /// </summary>
    class TabItemDragGripVisbilityConverter : IMultiValueConverter
    {
        /// <summary>
        /// Does the conversion from bool to visibility
        /// values[1] = if tab is selected
        /// values[2] = if is Mouse over
        /// values[3] = the tab itself
        /// values[4] = if mouse is inside the canvas area
        /// </summary>
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            try
            {
                bool inWindow = true;
                bool show = (bool)values[1];
                // An unselected tab shows the grip only while the mouse is over it and inside the
                // tab's native bounds.
                if (!show && UiUtil.CheckIfMouseInsideNative((FrameworkElement)values[3]))
                {
                    show = ((bool)values[2]);
                }

                // no drag dots while the mouse is inside the canvas area
                bool isMouseInCanvasArea = (bool)values[4];
                // The canvas check runs last, so it hides the grip even on the selected tab.
                if (isMouseInCanvasArea)
                    show = false;

                // Show grip is always false for the very first tab (home tab)
                bool displayGrip = !((((FrameworkElement)values[3]).Name.Equals("FirstTab")) || (((FrameworkElement)values[3]).Name.Equals("HomeTab")));

                // Hidden rather than Collapsed keeps the grip's space, so the tab layout does not
                // shift.
                return inWindow && show && displayGrip ? Visibility.Visible : Visibility.Hidden;
            }
            catch (System.Exception e)
            {
                DebugUtil.IgnoreException(e, "Conversion failed: " + values);
                // On failure this returns a bool, not a Visibility.
                return false;
            }

        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new System.Exception("The method or operation is not implemented.");
        }
    }
}
