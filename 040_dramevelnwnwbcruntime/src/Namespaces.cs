// Namespaces of the runtime layer that the desktop agent imports but takes no type from: each holds one anchor
// type so the imports resolve.
namespace dramevel.nw.nwbc.runtime.api.pipe
{
    internal static class PipeNamespace
    {
    }
}

namespace dramevel.nw.nwbc.runtime.api.ui
{
    internal static class UiNamespace
    {
    }
}

namespace dramevel.nw.nwbc.httpruntime.console
{
    internal static class ConsoleNamespace
    {
    }
}

namespace dramevel.nw.nwbc.httpruntime.login.implementation
{
    internal static class LoginImplementationNamespace
    {
    }
}
