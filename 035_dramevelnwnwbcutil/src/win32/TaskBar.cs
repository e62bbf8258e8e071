/*
 * Asks the shell for the taskbar's position through an app-bar message and returns its screen
 * edge. An unanswered query throws instead of giving a default.
 */
namespace dramevel.nw.nwbc.util.win32
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>Where the Windows taskbar stands (shell32's app bar query; throws where there is none).</summary>
    public static class TaskBar
    {
        public enum TaskBarEdge
        {
            Left = 0,
            Top = 1,
            Right = 2,
            Bottom = 3,
            Unknown = -1,
        }

        private const int ABM_GETTASKBARPOS = 5;

        [StructLayout(LayoutKind.Sequential)]
        private struct APPBARDATA
        {
            public int cbSize;
            public IntPtr hWnd;
            public int uCallbackMessage;
            public int uEdge;
            public int left, top, right, bottom;
            public IntPtr lParam;
        }

        [DllImport("shell32.dll")]
        private static extern IntPtr SHAppBarMessage(int dwMessage, ref APPBARDATA pData);

        public static TaskBarEdge GetTaskBarEdge()
        {
            // cbSize must be set for the shell to accept the structure.
            var data = new APPBARDATA { cbSize = Marshal.SizeOf(typeof(APPBARDATA)) };
            // Zero means the query failed, so no edge is known.
            if (SHAppBarMessage(ABM_GETTASKBARPOS, ref data) == IntPtr.Zero)
            {
                throw new InvalidOperationException("The taskbar position is not known.");
            }
            // Edge codes 0 to 3 map to Left, Top, Right and Bottom; any other value is cast
            // unchanged.
            return (TaskBarEdge)data.uEdge;
        }
    }
}
