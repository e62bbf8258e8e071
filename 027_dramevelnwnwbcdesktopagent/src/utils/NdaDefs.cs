namespace dramevel.nw.nwbc.desktopagent.utils
{
    /// <summary>
    /// Pipe name prefixes of the agent and of the shells' command pipes, and the names of the commands a shell
    /// sends first.
    /// </summary>
    public static class NdaDefs
    {
        public const string PIPE_NAME_DESKTOP_AGENT = "nwbc-desktop-agent";
        public const string PIPE_NAME_SHELLWINDOWHANDLER = "nwbc-nda-handler";
        public const string DCMD_PROCESS_CREATED = commands.ShellCmd.ShellCmdProcCreated;
        public const string DCMD_SHELL_CREATED = commands.ShellCmd.ShellCmdWndCreated;
    }
}
