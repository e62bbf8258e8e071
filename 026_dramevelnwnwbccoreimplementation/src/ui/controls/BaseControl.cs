using System;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.util;


namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// The animation mode.
    /// </summary>
    public enum AnimationMode
    {
        /// <summary>
        /// Selects how many animation steps a control runs.
        /// </summary>
        Single,
        Triple
    }

    /// <summary>
    /// The sort direction.
    /// </summary>
    public enum SortDirection
    {
        /// <summary>
        /// Unsorted means no ordering is applied to the items.
        /// </summary>
        Unsorted,
        Ascending,
        Descending,
    }

    /// <summary>
    /// The input modes.
    /// </summary>
    internal enum InputMode
    {
        /// <summary>
        /// Restricts what characters an input control accepts.
        /// </summary>
        OnlyText,
        Numeric,
        Normal
    }

    /// <summary>
    /// Forward declaration of a toggle handler.
    /// </summary>
    /// <param name="isChecked">true, if checked. false, if unchecked. null, if indeterminate.</param>
    public delegate void ToogleHandler(bool? isChecked);

}
