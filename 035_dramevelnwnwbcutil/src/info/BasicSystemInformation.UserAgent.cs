namespace dramevel.nw.nwbc.util.info
{
    using System;
    using System.Runtime.InteropServices;
    using System.Text;

    /// <summary>The user agent of the system's IE engine, as the IE control adapts it.</summary>
    public partial class BasicSystemInformation
    {
        [DllImport("urlmon.dll", CharSet = CharSet.Ansi)]
        private static extern int ObtainUserAgentString(int dwOption, StringBuilder pcszUAOut, ref int cbSize);

        /// <summary>
        /// The engine's own user agent (urlmon); where there is no urlmon, one of the same form built from the
        /// operating system's description.
        /// </summary>
        public static string GetOriginalUserAgent()
        {
            try
            {
                var size = 512;
                var agent = new StringBuilder(size);
                if (ObtainUserAgentString(0, agent, ref size) == 0)
                {
                    return agent.ToString();
                }
            }
            catch (DllNotFoundException)
            {
            }
            return "Mozilla/5.0 (" + Environment.OSVersion.VersionString + "; rv:11.0) like Gecko";
        }
    }
}
