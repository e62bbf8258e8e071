// The desktop agent's shell pipe server imports dramevel.nw.nwbc.util.io but takes no type from it: one anchor
// type makes the import resolve.
namespace dramevel.nw.nwbc.util.io
{
    internal static class IoNamespace
    {
    }
}
