using System.Windows;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// This class only adds the IsLoading flag, which defaults to false. Nothing here starts an
    /// animation, so showing it is left to the style.
    /// </summary>
    public class ToolBarToggleButtonWithLoadingAni : ToolBarToggleButton
    {
        /// <summary>
        /// When true weh will show a normal loading animation
        /// </summary>
        public static readonly DependencyProperty IsLoadingProperty =
            DependencyProperty.Register("IsLoading", typeof(bool), typeof(ToolBarToggleButtonWithLoadingAni),
                new UIPropertyMetadata(false));

        /// <summary>
        /// Gets or sets the is loading property.  This dependency property 
        /// indicates is loading.
        /// </summary>
        public bool IsLoading
        {
            get { return (bool)GetValue(IsLoadingProperty); }
            set { SetValue(IsLoadingProperty, value); }
        }        
    }
}
