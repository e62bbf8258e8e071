namespace dramevel.nw.nwbc.util.info
{
    using System;

    /// <summary>The kind of Windows the program runs on: the old 32-bit XP line, or a 32- or 64-bit newer one.</summary>
    public enum OsArchitecture
    {
        Unknown,
        XP,
        X_86,
        X_64
    }

    /// <summary>The version of the Windows the program runs on.</summary>
    public class WindowsVersion
    {
        /// <summary>Windows kernel versions, in order.</summary>
        public enum WindowsKernelVersion
        {
            Unknown = 0,
            Windows5_1_XP = 51,
            Windows6_0_Vista = 60,
            Windows6_1_Windows7 = 61,
            Windows6_2_Server2012 = 62,
            Windows6_3_Windows81 = 63,
            Windows10_0 = 100
        }

        public static readonly WindowsVersion INSTANCE = new WindowsVersion(Environment.OSVersion, Environment.Is64BitOperatingSystem);

        internal WindowsVersion(OperatingSystem os, bool is64Bit)
        {
            if (os.Platform != PlatformID.Win32NT)
            {
                KernelVersion = WindowsKernelVersion.Unknown;
                OsArchitecture = OsArchitecture.Unknown;
                return;
            }

            Version v = os.Version;
            KernelVersion = v.Major >= 10 ? WindowsKernelVersion.Windows10_0
                : v.Major == 6 ? (WindowsKernelVersion)(60 + Math.Min(v.Minor, 3))
                : v.Major == 5 && v.Minor >= 1 ? WindowsKernelVersion.Windows5_1_XP
                : WindowsKernelVersion.Unknown;
            OsArchitecture = v.Major < 6 && !is64Bit ? OsArchitecture.XP : is64Bit ? OsArchitecture.X_64 : OsArchitecture.X_86;
        }

        public WindowsKernelVersion KernelVersion { get; private set; }

        public OsArchitecture OsArchitecture { get; private set; }
    }
}
