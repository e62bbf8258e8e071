/*
 * Declares the shell's taskbar list COM interface and its creatable class so managed code can
 * create it with new and cast the result. COM calls go by vtable slot, not by name. The methods
 * must therefore stay in the inherited order: ITaskbarList, then ITaskbarList2, ITaskbarList3 and
 * ITaskbarList4. HrInit is called before the other methods, as NwbcTaskbar's TaskbarList property
 * does.
 */
using System;
using System.Runtime.InteropServices;
using dramevel.nw.nwbc.util.win32;

namespace dramevel.nw.nwbc.core.implementation.Taskbar.api
{
    /// <summary>The shell's taskbar list (ITaskbarList4): registers windows as tabs of a taskbar button.</summary>
    [ComImport]
    [Guid("c43dc798-95d1-4bea-9030-bb99e2983a1a")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface ITaskbarList4
    {
        // ITaskbarList
        void HrInit();
        void AddTab(IntPtr hwnd);
        void DeleteTab(IntPtr hwnd);
        void ActivateTab(IntPtr hwnd);
        void SetActiveAlt(IntPtr hwnd);

        // ITaskbarList2
        void MarkFullscreenWindow(IntPtr hwnd, [MarshalAs(UnmanagedType.Bool)] bool fullscreen);

        // ITaskbarList3
        void SetProgressValue(IntPtr hwnd, ulong completed, ulong total);
        void SetProgressState(IntPtr hwnd, TaskbarProgressBarState state);
        /// <summary>
        /// Makes hwndTab a tab thumbnail grouped under hwndMDI's taskbar button.
        /// </summary>
        void RegisterTab(IntPtr hwndTab, IntPtr hwndMDI);
        void UnregisterTab(IntPtr hwndTab);
        void SetTabOrder(IntPtr hwndTab, IntPtr hwndInsertBefore);
        void SetTabActive(IntPtr hwndTab, IntPtr hwndMDI, uint reserved);
        void ThumbBarAddButtons(IntPtr hwnd, uint buttons, IntPtr buttonArray);
        void ThumbBarUpdateButtons(IntPtr hwnd, uint buttons, IntPtr buttonArray);
        void ThumbBarSetImageList(IntPtr hwnd, IntPtr imageList);
        void SetOverlayIcon(IntPtr hwnd, IntPtr icon, [MarshalAs(UnmanagedType.LPWStr)] string description);
        void SetThumbnailTooltip(IntPtr hwnd, [MarshalAs(UnmanagedType.LPWStr)] string tip);
        void SetThumbnailClip(IntPtr hwnd, IntPtr clip);

        // ITaskbarList4
        void SetTabProperties(IntPtr hwndTab, Native.STPFLAG flags);
    }

    /// <summary>
    /// The empty ComImport class is created through its Guid attribute; casting the new object to
    /// ITaskbarList4 runs a COM QueryInterface.
    /// </summary>
    [ComImport]
    [Guid("56FDF344-FD6D-11d0-958A-006097C9A090")]
    [ClassInterface(ClassInterfaceType.None)]
    internal class CTaskbarList
    {
    }
}
