/*
 * Collects facts about the machine and the program for the about box and system report. Each
 * property reads its fact fresh on access, from HKLM through the Registry wrapper, from
 * Environment, from Win32 calls, or from the main assembly's file and attributes.
 * GetAllSystemInfos arranges some of them as three Tables of rows. The last table lists the files
 * registered through AddOtherImportantFilename with their file versions.
 */
namespace dramevel.nw.nwbc.util.info
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Reflection;
    using System.Runtime.InteropServices;
    using System.Security.Principal;

    // The facts the shell's about box and system report show. Windows facts come from the registry and user32/kernel32;
    // where the system has none of them (Mono on Linux) the value is null.
    public partial class BasicSystemInformation
    {
        /// <summary>
        /// Shared by all callers and guarded by locking on the list, in both
        /// AddOtherImportantFilename and GetAllSystemInfos.
        /// </summary>
        private static readonly List<string> _importantFiles = new List<string>();

        /// <summary>A table of the system report: a description, column names and rows of cells.</summary>
        public class Table
        {
            public Table(string description, params string[] columns)
            {
                Description = description;
                Columns = columns;
            }

            public string Description { get; set; }

            public string[] Columns { get; }

            /// <summary>
            /// Rows are object arrays kept in the order added; GetAllSystemInfos gives each row one
            /// cell per column.
            /// </summary>
            public List<object[]> Rows { get; } = new List<object[]>();

            public void AddRow(object[] cells)
            {
                Rows.Add(cells);
            }
        }

        /// <summary>The tables of the system report, in their order.</summary>
        public class Tables : List<Table>
        {
        }

        /// <summary>
        /// Each access creates a new wrapper on the machine root; nothing is cached between reads.
        /// </summary>
        private static Registry LocalMachine
        {
            get { return new Registry(Microsoft.Win32.Registry.LocalMachine); }
        }

        public static bool IsAdministrator
        {
            get
            {
                try
                {
                    // Any failure, such as a system without Windows identities, reports false
                    // rather than throwing.
                    return new WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator);
                }
                catch (Exception)
                {
                    return false;
                }
            }
        }

        public static string InstalledDotNetRuntime
        {
            get
            {
                string version = LocalMachine.GetString(@"SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full", "Version");
                // Example: a registry Version "4.8.1" with CLR 4.0.30319 gives "4.8.1 (CLR
                // 4.0.30319)". Without the key the CLR version appears twice.
                return (version ?? Environment.Version.ToString()) + " (CLR " + Environment.Version + ")";
            }
        }

        public static string InstalledJavaPlugin
        {
            get { return LocalMachine.GetString(@"SOFTWARE\JavaSoft\Java Runtime Environment", "CurrentVersion"); }
        }

        public static string InstalledDirectX
        {
            get { return LocalMachine.GetString(@"SOFTWARE\Microsoft\DirectX", "Version"); }
        }

        public static string OperatingSystem
        {
            // The bitness appended is that of the operating system, not of this process.
            get { return Environment.OSVersion.VersionString + (Environment.Is64BitOperatingSystem ? " (64-bit)" : " (32-bit)"); }
        }

        public static string ComputerTypeAndVendor()
        {
            string vendor = LocalMachine.GetString(@"HARDWARE\DESCRIPTION\System\BIOS", "SystemManufacturer");
            string product = LocalMachine.GetString(@"HARDWARE\DESCRIPTION\System\BIOS", "SystemProductName");
            // Null only when both values are missing. If only the vendor is missing, product "X1"
            // gives "X1 ()".
            return vendor == null && product == null ? null : (product + " (" + vendor + ")").Trim();
        }

        public static string CpuTypeAndSpeed()
        {
            string name = LocalMachine.GetString(@"HARDWARE\DESCRIPTION\System\CentralProcessor\0", "ProcessorNameString");
            // Example: name "Some CPU @ 2.40GHz " on 8 logical processors gives "Some CPU @
            // 2.40GHz, 8 logical processors". Without the name, just "8 logical processors".
            return (name != null ? name.Trim() + ", " : "") + Environment.ProcessorCount + " logical processors";
        }

        [StructLayout(LayoutKind.Sequential)]
        private class MEMORYSTATUSEX
        {
            /// <summary>
            /// GlobalMemoryStatusEx needs dwLength to hold the structure's size before the call.
            /// The initializer sets it, so every new instance is ready to pass in and get filled.
            /// </summary>
            public uint dwLength = (uint)Marshal.SizeOf(typeof(MEMORYSTATUSEX));
            public uint dwMemoryLoad;
            public ulong ullTotalPhys;
            public ulong ullAvailPhys;
            public ulong ullTotalPageFile;
            public ulong ullAvailPageFile;
            public ulong ullTotalVirtual;
            public ulong ullAvailVirtual;
            public ulong ullAvailExtendedVirtual;
        }

        [DllImport("kernel32.dll")]
        private static extern bool GlobalMemoryStatusEx([In, Out] MEMORYSTATUSEX buffer);

        public static string PhysicalMemory
        {
            get
            {
                try
                {
                    var status = new MEMORYSTATUSEX();
                    // Bytes become MB by integer division: 17179869184 / 1048576 = 16384 MB. A
                    // false return from the call gives null.
                    return GlobalMemoryStatusEx(status) ? (status.ullTotalPhys / (1024 * 1024)) + " MB" : null;
                }
                catch (Exception)
                {
                    // This also covers systems where kernel32 cannot be loaded, where the call
                    // throws.
                    return null;
                }
            }
        }

        public static string GraphicsCard
        {
            get
            {
                // Only subkey 0000 of that class key is read, so a single adapter's description is
                // reported.
                return LocalMachine.GetString(@"SYSTEM\CurrentControlSet\Control\Class\{4d36e968-e325-11ce-bfc1-08002be10318}\0000", "DriverDesc");
            }
        }

        public static string GraphicsCard2
        {
            get
            {
                string version = LocalMachine.GetString(@"SYSTEM\CurrentControlSet\Control\Class\{4d36e968-e325-11ce-bfc1-08002be10318}\0000", "DriverVersion");
                // Null without a description; the driver version is appended only when it exists.
                return GraphicsCard == null ? null : GraphicsCard + (version != null ? " (driver " + version + ")" : "");
            }
        }

        [DllImport("user32.dll")]
        private static extern int GetSystemMetrics(int index);

        public static string DisplayConfiguration
        {
            get
            {
                try
                {
                    // SM_CMONITORS, SM_CXSCREEN, SM_CYSCREEN
                    return GetSystemMetrics(80) + " monitor(s), primary " + GetSystemMetrics(0) + "x" + GetSystemMetrics(1);
                }
                catch (Exception)
                {
                    // When user32 cannot be called, the configuration is reported as null.
                    return null;
                }
            }
        }

        public static string DisplayConfiguration2
        {
            // Gives the same text as DisplayConfiguration.
            get { return DisplayConfiguration; }
        }

        private static Assembly MainAssembly
        {
            get { return SystemUtil.GetMainAssembly(); }
        }

        public static string ProductVersion
        {
            // Comes from the file's version resource of the main assembly, not from its
            // AssemblyVersion.
            get { return FileVersionInfo.GetVersionInfo(MainAssembly.Location).ProductVersion; }
        }

        public static DateTime BuildDate
        {
            // The last-write time of the main assembly file, so copying or rebuilding the file
            // moves it.
            get { return File.GetLastWriteTime(MainAssembly.Location); }
        }

        public static DateTime InstallationDate
        {
            // The creation time of the main assembly file on this machine, which a fresh copy
            // resets.
            get { return File.GetCreationTime(MainAssembly.Location); }
        }

        /// <summary>The build configuration of the program (Debug or Release).</summary>
        public static string BuildType
        {
            get
            {
                var attribute = MainAssembly.GetCustomAttribute<AssemblyConfigurationAttribute>();
                // A configuration attribute that passes IsSet wins; otherwise IsDebugBuild picks
                // "Debug" or "Release".
                return attribute != null && attribute.Configuration.IsSet() ? attribute.Configuration : (IsDebugBuild ? "Debug" : "Release");
            }
        }

        /// <summary>The codeline the program was built from (assembly metadata "Codeline"; "local" for builds without one).</summary>
        public static string Codeline
        {
            get
            {
                // The first metadata attribute whose key is exactly "Codeline" is used; the key
                // compare is case-sensitive.
                var attribute = MainAssembly.GetCustomAttributes<AssemblyMetadataAttribute>().FirstOrDefault(a => a.Key == "Codeline");
                return attribute != null ? attribute.Value : "local";
            }
        }

        /// <summary>True for builds of the release codeline (their files are signed).</summary>
        public static bool IsReleaseCodeline
        {
            // Compared ignoring case, so "Release" counts, while the fallback "local" never does.
            get { return string.Equals(Codeline, "release", StringComparison.OrdinalIgnoreCase); }
        }

        /// <summary>Adds a file whose version the system report lists.</summary>
        public static void AddOtherImportantFilename(string path)
        {
            lock (_importantFiles)
            {
                // Duplicates are detected by exact string comparison, so one file written with
                // different casing is listed twice.
                if (path.IsSet() && !_importantFiles.Contains(path))
                {
                    _importantFiles.Add(path);
                }
            }
        }

        /// <summary>The base tables of the system report: installed software, hardware, and the versions of important files.</summary>
        public static Tables GetAllSystemInfos()
        {
            // Rows come in a fixed order. A cell is null where the fact is unavailable, for
            // example a registry value that is absent.
            var software = new Table("Installed Software", "Name", "Value");
            software.AddRow(new object[] { "Operating System", OperatingSystem });
            software.AddRow(new object[] { ".NET", InstalledDotNetRuntime });
            software.AddRow(new object[] { "Internet Explorer", InstalledInternetExplorer });
            software.AddRow(new object[] { "Java", InstalledJavaPlugin });
            software.AddRow(new object[] { "DirectX", InstalledDirectX });

            var hardware = new Table("Hardware", "Name", "Value");
            hardware.AddRow(new object[] { "Computer", ComputerTypeAndVendor() });
            hardware.AddRow(new object[] { "CPU", CpuTypeAndSpeed() });
            hardware.AddRow(new object[] { "Memory", PhysicalMemory });
            hardware.AddRow(new object[] { "Graphics", GraphicsCard2 });

            var files = new Table("Important Files", "File", "Version");
            lock (_importantFiles)
            {
                foreach (string file in _importantFiles)
                {
                    // Versions are read when the report is built; a path whose file no longer
                    // exists shows "missing".
                    files.AddRow(new object[] { file, File.Exists(file) ? FileVersionInfo.GetVersionInfo(file).FileVersion : "missing" });
                }
            }
            // The tables come in the order software, hardware, then files.
            return new Tables { software, hardware, files };
        }
    }
}
