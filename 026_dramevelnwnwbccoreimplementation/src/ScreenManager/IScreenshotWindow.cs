using System;
using System.ComponentModel;

namespace dramevel.nw.nwbc.core.implementation.ScreenManager
{
    /// <summary>
    /// A window the window manager shows in its screen graph (shell windows and GUI session windows):
    /// it can be activated, closed, sized and captured by its handle.
    /// </summary>
    public interface IScreenshotWindow
    {
        event CancelEventHandler Closing;

        event System.Windows.SizeChangedEventHandler SizeChanged;

        System.Windows.WindowState WindowState { get; set; }

        void ActivateWindow();

        void CloseWindow();

        string GetTitle();

        /// <summary>Set for a window of its own (not a shell window hosting it).</summary>
        bool IsStandaloneWindow { get; }

        IntPtr GetHWND();
    }
}
