using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>The title text of a window caption.</summary>
    public class CaptionLabel : Label
    {
    }
}
