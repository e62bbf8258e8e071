using System;
using dramevel.nw.nwbc.desktopagent.commands;

namespace dramevel.nw.nwbc.core.implementation.desktopagent
{
    /// <summary>
    /// Listener for NdaCmd commands: OnCloseAll takes no arguments, while every other handler gets
    /// a native window handle and the command for window, tab, shortcut or jump list actions.
    /// </summary>
    public interface INdaCmdListener
    {
        void OnCloseAll();

        void OnCloseWindow(IntPtr wndHandle, NdaCmd cmd);

        void OnActivateWindow(IntPtr wndHandle, NdaCmd cmd);

        void OnAddNewTab(IntPtr wndHandle, NdaCmd cmd);

        void OnHandleShortcut(IntPtr wndHandle, NdaCmd cmd);

        void OnRefreshJumplist(IntPtr wndHandle, NdaCmd cmd);

        void OnCloseTab(IntPtr wndHandle, NdaCmd cmd);

        void OnSelectTab(IntPtr wndHandle, NdaCmd cmd);
    }
}
