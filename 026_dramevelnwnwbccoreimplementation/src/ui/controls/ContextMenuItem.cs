/*
 * MenuItem subclass that adds no members of its own; all its behavior comes from WPF's MenuItem.
 */
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

using dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    class ContextMenuItem : MenuItem
    {
    }
}
