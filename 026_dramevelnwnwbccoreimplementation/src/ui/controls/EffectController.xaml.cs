using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// A user control wrapping an arbitrary ContentControl allows in the context of 
    /// NWBC for desktop to define effects in XAML. 
    /// 
    /// Using this control as a resource it becomes usedable within the template file.
    /// The effect controller can be nested with other effect controllers as well
    /// </summary>
    public partial class EffectController : UserControl
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public EffectController()
        {
            InitializeComponent();
        }

        /// <summary>
        /// This property forwards the content to the internal content control
        /// </summary>
        public object EffectContent
        {
            // A plain CLR property, not a dependency property, so it can be set in XAML but cannot
            // be the target of a binding.
            set { _content.Content = value; }
            get { return _content.Content; }
        }
    }
}
