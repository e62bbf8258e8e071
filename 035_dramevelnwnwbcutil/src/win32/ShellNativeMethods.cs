namespace dramevel.nw.nwbc.util.win32
{
    using System;
    using System.Runtime.InteropServices;
    using dramevel.nw.nwbc.util.trace;

    /// <summary>Windows shell (shell32) functions the shell's download list uses.</summary>
    public static class ShellNativeMethods
    {
        [DllImport("shell32.dll", CharSet = CharSet.Unicode)]
        private static extern IntPtr ILCreateFromPathW(string path);

        [DllImport("shell32.dll")]
        private static extern void ILFree(IntPtr pidl);

        [DllImport("shell32.dll")]
        private static extern int SHOpenFolderAndSelectItems(IntPtr pidlFolder, uint count, IntPtr items, uint flags);

        /// <summary>Opens the folder of the file in the file manager with the file selected.</summary>
        public static void OpenFolderAndSelectFile(string fullPath, string fileName)
        {
            IntPtr pidl = ILCreateFromPathW(fullPath);
            if (pidl == IntPtr.Zero)
            {
                Log.Warn("Cannot show the file ", fileName, " in its folder: ", fullPath);
                return;
            }
            try
            {
                // The item itself given as the folder, with no children, opens its folder with it selected.
                SHOpenFolderAndSelectItems(pidl, 0, IntPtr.Zero, 0);
            }
            finally
            {
                ILFree(pidl);
            }
        }
    }
}
