using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Interaction logic for FontScaleSlider.xaml
    /// </summary>
    public partial class FontScaleSlider : UserControl
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public FontScaleSlider()
        {
            // This control sets no range or handlers on the slider; code in this assembly
            // configures it through ScaleSlider.
            InitializeComponent();
        }

        /// <summary>
        /// provides the slider of this control
        /// </summary>
        internal Slider ScaleSlider { get { return _slider; } }
    }
}
