/*
 * Declares the window messages, resource types, WinINet request flags, known folder ids and
 * kernel32, user32 and shell32 imports used by the browser parts, inside the partial Native class.
 * FindResource chains several imports: it loads a module as a data file, finds a resource, copies
 * its bytes and frees the module. PostMessage, Loword and Hiword are small helpers over message
 * numbers and packed message parameters.
 */
namespace dramevel.nw.nwbc.util.win32
{
    using System;
    using System.IO;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Win32 members the browser parts use (Chromium and Edge controls). The functions are the system's own; where the
    /// system lacks them (Mono on Linux) a call throws DllNotFoundException unless noted.
    /// </summary>
    public static partial class Native
    {
        /// <summary>Window messages.</summary>
        public enum WM
        {
            /// <summary>
            /// Values are raw message numbers; the PostMessage overload below casts them to int for
            /// the native call.
            /// </summary>
            DESTROY = 0x0002,
            KEYDOWN = 0x0100,
            GETOBJECT = 0x003D,
            MOUSEACTIVATE = 0x0021,
            NCLBUTTONDOWN = 0x00A1,
            LBUTTONDOWN = 0x0201,
            RBUTTONDOWN = 0x0204,
            MOUSEWHEEL = 0x020A,
            // used by the shell (026)
            WM_ACTIVATE = 0x0006,
            KILLFOCUS = 0x0008,
            SYSCOMMAND = 0x0112,
            /// <summary>
            /// WM_SYSCOMMAND is an alias with the same value, 0x0112, as SYSCOMMAND, so either name
            /// compares equal.
            /// </summary>
            WM_SYSCOMMAND = SYSCOMMAND,
            LBUTTONUP = 0x0202,
            ENTERSIZEMOVE = 0x0231,
            EXITSIZEMOVE = 0x0232,
            DWMSENDICONICTHUMBNAIL = 0x0323,
            DWMSENDICONICLIVEPREVIEWBITMAP = 0x0326,
        }

        /// <summary>Resource types of a module's resource section.</summary>
        public enum Win32ResourceType
        {
            /// <summary>
            /// FindResource passes this number as the integer resource type (cast to IntPtr) rather
            /// than as a type name string.
            /// </summary>
            RT_HTML = 23,
        }

        /// <summary>Request flags of WinINet's HttpOpenRequest.</summary>
        [Flags]
        public enum InetRequestFlags : uint
        {
            /// <summary>
            /// The enum is uint because INTERNET_FLAG_RELOAD uses the top bit. Flags combine with
            /// bitwise or, e.g. RELOAD | NO_UI = 0x80000200.
            /// </summary>
            INTERNET_FLAG_RELOAD = 0x80000000,
            INTERNET_FLAG_NO_CACHE_WRITE = 0x04000000,
            INTERNET_FLAG_SECURE = 0x00800000,
            INTERNET_FLAG_NO_COOKIES = 0x00080000,
            INTERNET_FLAG_NO_AUTO_REDIRECT = 0x00200000,
            INTERNET_FLAG_NO_UI = 0x00000200,
        }

        /// <summary>Known folder ids of the shell.</summary>
        public static class KnownFolder
        {
            /// <summary>
            /// Passed as rfid to SHGetKnownFolderPath. The returned path is memory allocated by the
            /// shell that the caller must free with CoTaskMemFree.
            /// </summary>
            public static readonly Guid Downloads = new Guid("374DE290-123F-4565-9164-39C4925E467B");
        }

        /// <summary>
        /// SetLastError lets a caller read the Win32 error with Marshal.GetLastWin32Error after a
        /// false result.
        /// </summary>
        [DllImport("user32.dll", SetLastError = true)]
        private static extern bool PostMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);

        public static bool PostMessage(IntPtr hWnd, WM msg, IntPtr wParam, IntPtr lParam)
        {
            return PostMessage(hWnd, (int)msg, wParam, lParam);
        }

        public static int Loword(long value)
        {
            // The cast to short sign-extends the low 16 bits, so negative coordinates survive:
            // 0x0005FFFE gives -2.
            return (short)(value & 0xFFFF);
        }

        public static int Hiword(long value)
        {
            // Bits above 31 are dropped and the word is sign-extended: 0xFFFB0010 gives -5 and
            // 0x0005FFFE gives 5.
            return (short)((value >> 16) & 0xFFFF);
        }

        [DllImport("shell32.dll")]
        public static extern int SHGetKnownFolderPath([MarshalAs(UnmanagedType.LPStruct)] Guid rfid, uint dwFlags, IntPtr hToken, out IntPtr ppszPath);

        [DllImport("kernel32.dll", SetLastError = true, CharSet = CharSet.Auto)]
        [return: MarshalAs(UnmanagedType.Bool)]
        public static extern bool GetDiskFreeSpaceEx(string lpDirectoryName, out ulong lpFreeBytesAvailable, out ulong lpTotalNumberOfBytes, out ulong lpTotalNumberOfFreeBytes);

        [DllImport("kernel32.dll", SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern bool SetDllDirectory(string lpPathName);

        [DllImport("kernel32.dll", SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern IntPtr LoadLibraryEx(string lpFileName, IntPtr hFile, uint dwFlags);

        [DllImport("kernel32.dll", SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern IntPtr FindResourceW(IntPtr hModule, string lpName, IntPtr lpType);

        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern IntPtr LoadResource(IntPtr hModule, IntPtr hResInfo);

        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern IntPtr LockResource(IntPtr hResData);

        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern uint SizeofResource(IntPtr hModule, IntPtr hResInfo);

        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern bool FreeLibrary(IntPtr hModule);

        /// <summary>The bytes of a resource of the given module (a file in the program's folder); throws when there is none.</summary>
        public static byte[] FindResource(string moduleName, string resourceName, Win32ResourceType type)
        {
            // The module is resolved against the program's base directory, not the current
            // directory.
            string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, moduleName);
            // Loading as a data file only maps the file for resource access; none of the module's
            // code runs.
            const uint LOAD_LIBRARY_AS_DATAFILE = 0x2;
            IntPtr module = LoadLibraryEx(path, IntPtr.Zero, LOAD_LIBRARY_AS_DATAFILE);
            if (module == IntPtr.Zero)
            {
                throw new FileNotFoundException("Cannot load module", path);
            }
            try
            {
                IntPtr info = FindResourceW(module, resourceName, (IntPtr)(int)type);
                if (info == IntPtr.Zero)
                {
                    // Both failure paths throw FileNotFoundException, so callers catch one
                    // exception type for a missing module or a missing resource.
                    throw new FileNotFoundException("No resource " + resourceName + " in " + moduleName);
                }
                // SizeofResource gives the length in bytes. The data pointer from LockResource is
                // only valid while the module is loaded, so the bytes are copied before
                // FreeLibrary runs.
                var bytes = new byte[SizeofResource(module, info)];
                Marshal.Copy(LockResource(LoadResource(module, info)), bytes, 0, bytes.Length);
                return bytes;
            }
            finally
            {
                // Runs on success and on either exception, so the module handle is never left
                // loaded.
                FreeLibrary(module);
            }
        }
    }
}
