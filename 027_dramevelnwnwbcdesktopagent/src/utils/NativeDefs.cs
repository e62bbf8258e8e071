// The result and error codes the desktop agent's commands and pipes use. The namespace shares its name with the
// util class dramevel.nw.nwbc.util.win32.Native (the files import it as a namespace), so it lives in this
// assembly only.
namespace dramevel.nw.nwbc.util.win32.Native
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
