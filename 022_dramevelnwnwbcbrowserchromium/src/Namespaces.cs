// Namespaces the Chromium part imports but takes no type from (left from other versions of the code): each holds one
// anchor type so the imports resolve. The alias in util/Enums.cs names dramevel.nw.nwbc.url.Url.
namespace CefControl.Runtime
{
    internal static class RuntimeNamespace
    {
    }
}

namespace CefControl.Runtime.Db
{
    internal static class DbNamespace
    {
    }
}

namespace CefControl.Runtime.Wrappers
{
    internal static class WrappersNamespace
    {
    }
}

namespace dramevel.nw.nwbc.browser.Interfaces
{
    internal static class InterfacesNamespace
    {
    }
}

namespace dramevel.nw.nwbc.browser.chromium.Forms
{
    internal static class FormsNamespace
    {
    }
}

namespace dramevel.nw.nwbc.browser.chromium.Scheme
{
    internal static class SchemeNamespace
    {
    }
}

namespace dramevel.nw.nwbc.browser.chromium.events
{
    internal static class EventsNamespace
    {
    }
}

namespace dramevel.nw.nwbc.core.events
{
    internal static class ChromiumEventsNamespace
    {
    }
}

namespace dramevel.nw.nwbc.core.dispatcher.messages
{
    internal static class ChromiumMessagesNamespace
    {
    }
}

namespace dramevel.nw.nwbc.util.diagnostics
{
    internal static class ChromiumDiagnosticsNamespace
    {
    }
}

namespace dramevel.nw.nwbc.url
{
    internal static class Url
    {
    }
}
