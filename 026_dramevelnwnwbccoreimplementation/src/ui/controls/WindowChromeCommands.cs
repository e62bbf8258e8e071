/*
 * Defines three command models for the window's close, maximize/restore and minimize buttons. Each
 * keeps the element it was created for, reports itself executable only while its IsActive flag
 * from CommandModel is true, and on execution finds the CanvasWindow holding that element through
 * CoreUiUtil.GetParentWindow and calls that window's matching click handler.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;


namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    using dramevel.nw.nwbc.core.implementation.ui.windows;
    using dramevel.nw.nwbc.core.implementation.MVVM;
    using dramevel.nw.nwbc.core.implementation.util;
    /// <summary>
    /// Command for Closing of the Window via the X button in the Front End
    /// </summary>
    public class CloseWindowCommandModel : CommandModel
    {
        /// <summary>
        /// Only the element is stored, not the window; the window is looked up on each execution,
        /// so the command acts on whichever CanvasWindow holds the element at the time the button
        /// is used.
        /// </summary>
        private FrameworkElement _child;

        public CloseWindowCommandModel(FrameworkElement child, string description)
                           : base(description)
        {
            _child = child;
        }
        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            if (this.IsActive)
            {
                e.CanExecute = true;
            }
            else
            {
                e.CanExecute = false;
            }
            // Marking the query handled stops the CanExecute query from routing further up the
            // element tree, so IsActive alone decides whether the button is enabled.
            e.Handled = true;
        }

        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            CanvasWindow window = CoreUiUtil.GetParentWindow (_child);
            // The window handler is called directly rather than through a routed event, which is
            // why null is passed for both its sender and its event arguments.
            window.OnCloseClicked (null, null);
        }
    }

    /// <summary>
    /// Command for Maximizing and Restoring of the Window via the Maximize/Restore button in the Front End
    /// </summary>
    public class MaximizeRestoreWindowCommandModel : CommandModel
    {
        private FrameworkElement _child;
        public MaximizeRestoreWindowCommandModel(FrameworkElement child, string description)
                           : base(description)
        {
            _child = child;
        }
        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            if (this.IsActive)
            {
                e.CanExecute = true;
            }
            else
            {
                e.CanExecute = false;
            }
            e.Handled = true;
        }

        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            CanvasWindow window = CoreUiUtil.GetParentWindow (_child);
            // Only OnMaximizeClicked is called; this class has no separate restore path of its
            // own.
            window.OnMaximizeClicked (null, null);
        }
    }

    /// <summary>
    /// Command for Minimizing of the Window via the Minimize in the Front End
    /// </summary>
    public class MinimizeWindowCommandModel : CommandModel
    {
        private FrameworkElement _child;
        public MinimizeWindowCommandModel(FrameworkElement child, string description)
                           : base(description)
        {
            _child = child;
        }
        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            if (this.IsActive)
            {
                e.CanExecute = true;
            }
            else
            {
                e.CanExecute = false;
            }
            e.Handled = true;
        }

        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            CanvasWindow window = CoreUiUtil.GetParentWindow(_child);
            window.OnMinimizeClicked(null, null);
        }
    }
}
