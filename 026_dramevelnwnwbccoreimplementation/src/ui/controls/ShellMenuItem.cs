using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>An entry of the shell menu.</summary>
    public class ShellMenuItem : MenuItem
    {
    }
}
