namespace dramevel.nw.nwbc.util.info
{
    using System.Diagnostics;
    using System.Reflection;

    /// <summary>
    /// Facts about the running program and machine. The shell extends it with its own facts.
    /// </summary>
    public partial class BasicSystemInformation
    {
        protected BasicSystemInformation()
        {
        }

        /// <summary>True when the main assembly was built for debugging (carries a DebuggableAttribute with the JIT optimizer off).</summary>
        public static bool IsDebugBuild
        {
            get
            {
                var attribute = SystemUtil.GetMainAssembly().GetCustomAttribute<DebuggableAttribute>();
                return attribute != null && attribute.IsJITOptimizerDisabled;
            }
        }

        /// <summary>
        /// Version of the installed Internet Explorer (registry value svcVersion, else Version), or null when none is installed.
        /// </summary>
        public static string InstalledInternetExplorer
        {
            get
            {
                return LocalMachine.GetString(@"SOFTWARE\Microsoft\Internet Explorer", "svcVersion")
                       ?? LocalMachine.GetString(@"SOFTWARE\Microsoft\Internet Explorer", "Version");
            }
        }
    }
}
