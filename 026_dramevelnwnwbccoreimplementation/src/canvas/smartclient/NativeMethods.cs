namespace dramevel.nw.nwbc.core.implementation.canvas.smartclient
{
    /// <summary>The COM result codes the OLE site returns.</summary>
    internal static class NativeMethods
    {
        internal const int S_OK = 0;
        internal const int S_FALSE = 1;
        internal const int E_NOTIMPL = unchecked((int)0x80004001);
    }
}
