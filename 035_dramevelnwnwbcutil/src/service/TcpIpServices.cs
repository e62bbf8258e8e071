namespace dramevel.nw.nwbc.util.service
{
    using System;
    using System.IO;

    /// <summary>The system's TCP/IP services file (port names the GUI logon resolves message servers with).</summary>
    public static class TcpIpServices
    {
        public static string ServicesFilePath =>
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "drivers", "etc", "services");
    }
}
