/*
 * Declares the handler signatures for the control's events, one delegate per event, each marked
 * ComVisible(false) so COM type export leaves it out. Every argument is marshaled inward only,
 * except the two handled flags, which are passed by reference in both directions.
 */
using System.Runtime.InteropServices;

namespace EdgeAxControl
{
    /// <summary>
    /// Because handled is [In, Out] ref, a value the handler assigns is visible to the raiser once
    /// the call returns.
    /// </summary>
    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler([In] uint virtualKey, [In] int modifiers, [In, Out] ref bool handled);

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnContainsFullScreenElementChangedEventHandler([In] bool containsFullScreenElement);

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnContentLoadingEventHandler([In] bool isErrorPage);

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnGotFocusEventHandler();

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnHistoryChangedEventHandler([In] bool canGoBack, [In] bool canGoForward);

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnLostFocusEventHandler();

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnMenuShortcutEventHandler();

    /// <summary>
    /// The status arrives as a plain int next to the success flag, not as an enum type.
    /// </summary>
    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnNavigationCompleteEventHandler([In] bool isSuccess, [In] int webErrorStatus);

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnProcessFailedEventHandler([In] int reason);

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnSourceChangedEventHandler([In] bool isNewDocument);

    /// <summary>
    /// The handled flag here travels both ways, as in the accelerator key handler.
    /// </summary>
    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnTabOutEventHandler([In] bool forward, [In, Out] ref bool handled);

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnUserRefreshEventHandler();

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnWebViewCreatedEventHandler();

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnWindowCloseRequestedEventHandler();

    [ComVisible(false)]
    public delegate void IEdgeControlEvents_OnZoomFactorChangedEventHandler([In] int newZoomFactor);
}
