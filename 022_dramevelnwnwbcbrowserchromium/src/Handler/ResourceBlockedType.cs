/*
 * Marks a request as not blocked, blocked as main frame, or blocked as a resource.
 */
using dramevel.nw.nwbc.browser.chromium.Filters;
using dramevel.nw.nwbc.browser.Interfaces;
using CefSharp;

namespace dramevel.nw.nwbc.browser.chromium.Handler
{
    public enum ResourceBlockedType
    {
        NotBlocked = 0,
        MainFrameBlocked = 1,
        ResourceBlocked = 2
    }
}
