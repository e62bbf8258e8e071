namespace dramevel.nw.nwbc.util.win32
{
    // The result and error codes of the desktop agent's commands and pipes (027). They are nested in Native, so that
    // a program that references both the agent and this assembly (the shell, 026) sees one Native: the agent's files
    // import them with "using static dramevel.nw.nwbc.util.win32.Native;".
    public static partial class Native
    {
        public enum HResult
        {
            S_OK,
            NWBC_OK
        }

        public static class LastError
        {
            public const int ERROR_BROKEN_PIPE = 109;
            public const int ERROR_PIPE_CONNECTED = 535;
        }
    }
}
