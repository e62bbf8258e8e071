namespace dramevel.nw.nwbc.httpruntime.login.nwsso
{
    /// <summary>
    /// The shell's access to the single sign-on client (an outside COM server that logs on with certificates). The
    /// client is not to be had here: this plain stand-in reports it as not installed, so logons take the ordinary way.
    /// </summary>
    public static class NwSsoCom
    {
        public static bool IsNwSsoInstalled => false;
    }
}
