/*
 * Adapts incoming calls on the IEdgeControlEvents interface to .NET delegates. Each interface
 * method checks its own delegate field and, when one is set, passes every argument through to it
 * unchanged; when none is set, the call does nothing and returns. Code elsewhere in the assembly
 * creates the instance, since only it can reach the internal constructor, and fills the public
 * delegate fields. Those fields are the only state, and a handler can be added, replaced or
 * cleared at any time by writing its field.
 */
namespace EdgeAxControl
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// With ClassInterfaceType.None no class interface is generated for COM, so COM clients see
    /// only the implemented IEdgeControlEvents interface. FHidden marks the type as hidden in the
    /// type library, so browsers that honour the flag do not list it.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class IEdgeControlEvents_SinkHelper : IEdgeControlEvents
    {
        /// <summary>
        /// One public delegate field per interface method, each matched to that method's exact
        /// signature. A null field means the event is ignored. A field can also hold a combined
        /// delegate, in which case every handler in its invocation list runs in turn for one call.
        /// </summary>
        public IEdgeControlEvents_OnScriptFinishedEventHandler m_OnScriptFinishedDelegate;
        public IEdgeControlEvents_OnNavigationStartingEventHandler m_OnNavigationStartingDelegate;
        public IEdgeControlEvents_OnSourceChangedEventHandler m_OnSourceChangedDelegate;
        public IEdgeControlEvents_OnNavigationCompleteEventHandler m_OnNavigationCompleteDelegate;
        public IEdgeControlEvents_OnTabOutEventHandler m_OnTabOutDelegate;
        public IEdgeControlEvents_OnGotFocusEventHandler m_OnGotFocusDelegate;
        public IEdgeControlEvents_OnLostFocusEventHandler m_OnLostFocusDelegate;
        public IEdgeControlEvents_OnDocumentTitleChangedEventHandler m_OnDocumentTitleChangedDelegate;
        public IEdgeControlEvents_OnZoomFactorChangedEventHandler m_OnZoomFactorChangedDelegate;
        public IEdgeControlEvents_OnProcessFailedEventHandler m_OnProcessFailedDelegate;
        public IEdgeControlEvents_OnWebMessageReceivedEventHandler m_OnWebMessageReceivedDelegate;
        public IEdgeControlEvents_OnPermissionRequestedEventHandler m_OnPermissionRequestedDelegate;
        public IEdgeControlEvents_OnScriptDialogOpeningEventHandler m_OnScriptDialogOpeningDelegate;
        public IEdgeControlEvents_OnNewWindowRequestedEventHandler m_OnNewWindowRequestedDelegate;
        public IEdgeControlEvents_OnWebViewCreatedEventHandler m_OnWebViewCreatedDelegate;
        public IEdgeControlEvents_OnQueryFinishedEventHandler m_OnQueryFinishedDelegate;
        public IEdgeControlEvents_OnWebResourceRequestedEventHandler m_OnWebResourceRequestedDelegate;
        public IEdgeControlEvents_OnDevtoolsEventEventHandler m_OnDevtoolsEventDelegate;
        public IEdgeControlEvents_OnContainsFullScreenElementChangedEventHandler m_OnContainsFullScreenElementChangedDelegate;
        public IEdgeControlEvents_OnAcceleratorKeyPressedEventHandler m_OnAcceleratorKeyPressedDelegate;
        public IEdgeControlEvents_OnMenuShortcutEventHandler m_OnMenuShortcutDelegate;
        public IEdgeControlEvents_OnUserRefreshEventHandler m_OnUserRefreshDelegate;
        public IEdgeControlEvents_OnScreenCapturedEventHandler m_OnScreenCapturedDelegate;
        public IEdgeControlEvents_OnHistoryChangedEventHandler m_OnHistoryChangedDelegate;
        public IEdgeControlEvents_OnContentLoadingEventHandler m_OnContentLoadingDelegate;
        public IEdgeControlEvents_OnWindowCloseRequestedEventHandler m_OnWindowCloseRequestedDelegate;
        public IEdgeControlEvents_OnErrorInAsyncTaskEventHandler m_OnErrorInAsyncTaskDelegate;
        public IEdgeControlEvents_OnCreatingWebViewEnvironmentEventHandler m_OnCreatingWebViewEnvironmentDelegate;
        /// <summary>
        /// An integer slot that the constructor sets to zero. Nothing in this class reads or
        /// changes it afterwards, so any meaning it has comes from the code that owns the instance.
        /// </summary>
        public int m_dwCookie;

        /// <summary>
        /// This is the pattern every method below follows: a null check, then a direct call with
        /// the same arguments in the same order. Any exception a handler throws goes back to
        /// whoever raised the event, since nothing here catches it.
        /// </summary>
        public void OnScriptFinished(string A_1, string A_2, bool A_3)
        {
            if (m_OnScriptFinishedDelegate != null)
            {
                m_OnScriptFinishedDelegate(A_1, A_2, A_3);
                return;
            }
        }

        /// <summary>
        /// The last parameter is by reference and is passed on with ref. Whatever the handler
        /// assigns reaches the caller's variable. When no handler is set, the caller gets back the
        /// value it passed in.
        /// </summary>
        public void OnNavigationStarting(string A_1, bool A_2, bool A_3, bool A_4, string A_5, ref bool A_6)
        {
            if (m_OnNavigationStartingDelegate != null)
            {
                m_OnNavigationStartingDelegate(A_1, A_2, A_3, A_4, A_5, ref A_6);
                return;
            }
        }

        public void OnSourceChanged(bool A_1)
        {
            if (m_OnSourceChangedDelegate != null)
            {
                m_OnSourceChangedDelegate(A_1);
                return;
            }
        }

        public void OnNavigationComplete(bool A_1, int A_2)
        {
            if (m_OnNavigationCompleteDelegate != null)
            {
                m_OnNavigationCompleteDelegate(A_1, A_2);
                return;
            }
        }

        /// <summary>
        /// The second argument is ref. If the field holds several combined handlers, each one sees
        /// the value left by the handler before it, and the caller receives whatever the last
        /// handler leaves.
        /// </summary>
        public void OnTabOut(bool A_1, ref bool A_2)
        {
            if (m_OnTabOutDelegate != null)
            {
                m_OnTabOutDelegate(A_1, ref A_2);
                return;
            }
        }

        /// <summary>
        /// Events with no arguments still go through the null check, so raising one with no handler
        /// attached is a no-op and not a NullReferenceException.
        /// </summary>
        public void OnGotFocus()
        {
            if (m_OnGotFocusDelegate != null)
            {
                m_OnGotFocusDelegate();
                return;
            }
        }

        public void OnLostFocus()
        {
            if (m_OnLostFocusDelegate != null)
            {
                m_OnLostFocusDelegate();
                return;
            }
        }

        public void OnDocumentTitleChanged(string A_1)
        {
            if (m_OnDocumentTitleChangedDelegate != null)
            {
                m_OnDocumentTitleChangedDelegate(A_1);
                return;
            }
        }

        public void OnZoomFactorChanged(int A_1)
        {
            if (m_OnZoomFactorChangedDelegate != null)
            {
                m_OnZoomFactorChangedDelegate(A_1);
                return;
            }
        }

        public void OnProcessFailed(int A_1)
        {
            if (m_OnProcessFailedDelegate != null)
            {
                m_OnProcessFailedDelegate(A_1);
                return;
            }
        }

        public void OnWebMessageReceived(string A_1, string A_2)
        {
            if (m_OnWebMessageReceivedDelegate != null)
            {
                m_OnWebMessageReceivedDelegate(A_1, A_2);
                return;
            }
        }

        /// <summary>
        /// Only the third argument is ref. The first two are copied into the handler, so changing
        /// them there has no effect on the caller.
        /// </summary>
        public void OnPermissionRequested(string A_1, int A_2, ref int A_3)
        {
            if (m_OnPermissionRequestedDelegate != null)
            {
                m_OnPermissionRequestedDelegate(A_1, A_2, ref A_3);
                return;
            }
        }

        /// <summary>
        /// Two ref arguments, a string and a bool, come after three by-value ones. The handler can
        /// replace the string with null or any other value, and that value goes straight back to
        /// the caller.
        /// </summary>
        public void OnScriptDialogOpening(string A_1, int A_2, string A_3, ref string A_4, ref bool A_5)
        {
            if (m_OnScriptDialogOpeningDelegate != null)
            {
                m_OnScriptDialogOpeningDelegate(A_1, A_2, A_3, ref A_4, ref A_5);
                return;
            }
        }

        /// <summary>
        /// The object argument is passed as the same reference the caller supplied, with no
        /// wrapping or conversion here. Only the final bool is ref.
        /// </summary>
        public void OnNewWindowRequested(string A_1, bool A_2, object A_3, ref bool A_4)
        {
            if (m_OnNewWindowRequestedDelegate != null)
            {
                m_OnNewWindowRequestedDelegate(A_1, A_2, A_3, ref A_4);
                return;
            }
        }

        public void OnWebViewCreated()
        {
            if (m_OnWebViewCreatedDelegate != null)
            {
                m_OnWebViewCreatedDelegate();
                return;
            }
        }

        public void OnQueryFinished(string A_1, bool A_2)
        {
            if (m_OnQueryFinishedDelegate != null)
            {
                m_OnQueryFinishedDelegate(A_1, A_2);
                return;
            }
        }

        /// <summary>
        /// The widest signature: one by-value int, six ref arguments and a trailing object. All six
        /// ref values flow back to the caller in the same positions after the handler returns.
        /// </summary>
        public void OnWebResourceRequested(int A_1, ref string A_2, ref string A_3, ref string A_4, ref string A_5, ref bool A_6, ref bool A_7, object A_8)
        {
            if (m_OnWebResourceRequestedDelegate != null)
            {
                m_OnWebResourceRequestedDelegate(A_1, ref A_2, ref A_3, ref A_4, ref A_5, ref A_6, ref A_7, A_8);
                return;
            }
        }

        public void OnDevtoolsEvent(string A_1, string A_2)
        {
            if (m_OnDevtoolsEventDelegate != null)
            {
                m_OnDevtoolsEventDelegate(A_1, A_2);
                return;
            }
        }

        public void OnContainsFullScreenElementChanged(bool A_1)
        {
            if (m_OnContainsFullScreenElementChangedDelegate != null)
            {
                m_OnContainsFullScreenElementChangedDelegate(A_1);
                return;
            }
        }

        /// <summary>
        /// The first argument is unsigned, so a handler must declare uint to match this delegate
        /// type. The third argument is ref and is passed back as the other ref arguments are.
        /// </summary>
        public void OnAcceleratorKeyPressed(uint A_1, int A_2, ref bool A_3)
        {
            if (m_OnAcceleratorKeyPressedDelegate != null)
            {
                m_OnAcceleratorKeyPressedDelegate(A_1, A_2, ref A_3);
                return;
            }
        }

        public void OnMenuShortcut()
        {
            if (m_OnMenuShortcutDelegate != null)
            {
                m_OnMenuShortcutDelegate();
                return;
            }
        }

        public void OnUserRefresh()
        {
            if (m_OnUserRefreshDelegate != null)
            {
                m_OnUserRefreshDelegate();
                return;
            }
        }

        /// <summary>
        /// The single object argument is forwarded as received, so the handler gets whatever
        /// runtime type the caller passed.
        /// </summary>
        public void OnScreenCaptured(object A_1)
        {
            if (m_OnScreenCapturedDelegate != null)
            {
                m_OnScreenCapturedDelegate(A_1);
                return;
            }
        }

        public void OnHistoryChanged(bool A_1, bool A_2)
        {
            if (m_OnHistoryChangedDelegate != null)
            {
                m_OnHistoryChangedDelegate(A_1, A_2);
                return;
            }
        }

        public void OnContentLoading(bool A_1)
        {
            if (m_OnContentLoadingDelegate != null)
            {
                m_OnContentLoadingDelegate(A_1);
                return;
            }
        }

        public void OnWindowCloseRequested()
        {
            if (m_OnWindowCloseRequestedDelegate != null)
            {
                m_OnWindowCloseRequestedDelegate();
                return;
            }
        }

        public void OnErrorInAsyncTask(string A_1, int A_2)
        {
            if (m_OnErrorInAsyncTaskDelegate != null)
            {
                m_OnErrorInAsyncTaskDelegate(A_1, A_2);
                return;
            }
        }

        /// <summary>
        /// Every argument here is ref, so this method only carries values in both directions. When
        /// no handler is set, all five come back exactly as the caller sent them.
        /// </summary>
        public void OnCreatingWebViewEnvironment(ref string A_1, ref string A_2, ref string A_3, ref string A_4, ref bool A_5)
        {
            if (m_OnCreatingWebViewEnvironmentDelegate != null)
            {
                m_OnCreatingWebViewEnvironmentDelegate(ref A_1, ref A_2, ref A_3, ref A_4, ref A_5);
                return;
            }
        }

        /// <summary>
        /// Internal, so only code in this assembly can create a sink. Outside code can still write
        /// its public fields once it holds a reference to one.
        /// </summary>
        internal IEdgeControlEvents_SinkHelper()
        {
            // The assignments below only restate the defaults the runtime already gives fields:
            // zero for the int and null for each delegate. A new sink therefore starts with no
            // handlers, and every event is ignored until a field is set.
            this.m_dwCookie = 0;
            this.m_OnScriptFinishedDelegate = null;
            this.m_OnNavigationStartingDelegate = null;
            this.m_OnSourceChangedDelegate = null;
            this.m_OnNavigationCompleteDelegate = null;
            this.m_OnTabOutDelegate = null;
            this.m_OnGotFocusDelegate = null;
            this.m_OnLostFocusDelegate = null;
            this.m_OnDocumentTitleChangedDelegate = null;
            this.m_OnZoomFactorChangedDelegate = null;
            this.m_OnProcessFailedDelegate = null;
            this.m_OnWebMessageReceivedDelegate = null;
            this.m_OnPermissionRequestedDelegate = null;
            this.m_OnScriptDialogOpeningDelegate = null;
            this.m_OnNewWindowRequestedDelegate = null;
            this.m_OnWebViewCreatedDelegate = null;
            this.m_OnQueryFinishedDelegate = null;
            this.m_OnWebResourceRequestedDelegate = null;
            this.m_OnDevtoolsEventDelegate = null;
            this.m_OnContainsFullScreenElementChangedDelegate = null;
            this.m_OnAcceleratorKeyPressedDelegate = null;
            this.m_OnMenuShortcutDelegate = null;
            this.m_OnUserRefreshDelegate = null;
            this.m_OnScreenCapturedDelegate = null;
            this.m_OnHistoryChangedDelegate = null;
            this.m_OnContentLoadingDelegate = null;
            this.m_OnWindowCloseRequestedDelegate = null;
            this.m_OnErrorInAsyncTaskDelegate = null;
            this.m_OnCreatingWebViewEnvironmentDelegate = null;
        }
    }
}
