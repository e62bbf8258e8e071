using System;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.sapgui;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using UI = dramevel.nw.nwbc.uiutil.api.UI;
using SystemTask = System.Threading.Tasks.Task;
using TaskCompletion = System.Threading.Tasks.TaskCompletionSource<bool>;

namespace dramevel.nw.nwbc.core.implementation.model
{
    /// <summary>
    /// Carries out the navigations of the shell: it picks the target after the navigation mode (the current tab, a new
    /// tab or a new shell window) and lets the canvas container of that tab navigate to the node.
    /// </summary>
    public class NavigationController
    {
        /// <summary>Ctrl held opens the target in a new tab, Shift in a new window; otherwise the mode stays.</summary>
        public static LsapiNavMode CheckCtrlShiftKey(LsapiNavMode mode)
        {
            if ((Keyboard.Modifiers & ModifierKeys.Shift) != 0)
            {
                return LsapiNavMode.NewWindow;
            }
            if ((Keyboard.Modifiers & ModifierKeys.Control) != 0)
            {
                return LsapiNavMode.TabInsert;
            }
            return mode;
        }

        /// <summary>True when the window's canvas shows the given session.</summary>
        public static bool IsSameSession(CanvasWindow window, SessionId sessionId)
        {
            return sessionId != null && Equals(window?.CanvasContainer?.SessionInfo?.Session?.Id, sessionId);
        }

        internal static bool OpensNewWindow(LsapiNavMode mode)
        {
            return mode == LsapiNavMode.NewWindow || mode == LsapiNavMode.NewWin || mode == LsapiNavMode.NEW_WINDOW;
        }

        internal static bool OpensNewTab(LsapiNavMode mode)
        {
            return mode == LsapiNavMode.TabInsert || mode == LsapiNavMode.NativeTab || mode == LsapiNavMode.NewTabOrNewWindow;
        }

        /// <summary>Navigates on the UI thread; the task ends when the target canvas started navigating.</summary>
        public SystemTask Navigate(NavigationContext context)
        {
            var done = new TaskCompletion();
            UI.Thread.RunOrBeginRun((state, args) =>
            {
                try
                {
                    NavigateInternal(context);
                    done.SetResult(true);
                }
                catch (Exception e)
                {
                    Log.LogException(e, "Navigation to ", context?.Node, " failed");
                    done.SetResult(false);
                }
            });
            return done.Task;
        }

        /// <summary>Navigates at once (on the UI thread); returns the container that renders the target.</summary>
        internal ICanvasContainer NavigateNow(NavigationContext context)
        {
            return NavigateInternal(context);
        }

        private ICanvasContainer NavigateInternal(NavigationContext context)
        {
            using (new Footprint(null, "node=", context.Node, " mode=", context.NavigationMode))
            {
                ShellWindow window = ShellWindow.LastUsedShellWindow;
                if (window == null || OpensNewWindow(context.NavigationMode))
                {
                    // The new window's tab container starts with this navigation.
                    return ShellWindow.Create(context)._tabbedContainer.GetCanvasContainer();
                }
                if (OpensNewTab(context.NavigationMode) || window._tabbedContainer.ViewModel.CurrentTab == null)
                {
                    var tab = new TabModel { TabType = TabType.NORMAL, NavigationContext = context };
                    window._tabbedContainer.ViewModel.AddTab(tab, window._tabbedContainer.ViewModel.CurrentTab);
                }
                ICanvasContainer container = window._tabbedContainer.GetCanvasContainer()?.AsyncNavigate(context);
                window.Activate();
                return container;
            }
        }

        /// <summary>Opens the new tab page of the active connection.</summary>
        public SystemTask NavigateToNewTabPage(LsapiNavMode mode, CanvasWindow window = null)
        {
            // A Fiori connection's new tab page is its launchpad.
            Node node = FederatedRuntime.INSTANCE?.GetNewFioriPageNode() ?? FederatedRuntime.INSTANCE?.GetNewTabPageNode();
            if (node == null)
            {
                Log.Warn("No new tab page for the active connection");
                return SystemTask.FromResult(false);
            }
            return Navigate(new NavigationContext(node) { NavigationMode = mode });
        }

        /// <summary>Opens a GUI page for the session (a shortcut session, or null for an empty GUI canvas).</summary>
        internal SystemTask NavigateToSapGuiPage(SapGuiSessionEx session, bool emptyGuiCanvas, LsapiNavMode mode)
        {
            return NavigateToSapGuiPage(session, emptyGuiCanvas ? Translation.Get(NwbcTextID.SH_NEWTAB_PAGE) : null, mode);
        }

        /// <summary>Opens a GUI page with the given title (the new tab page of a GUI connection).</summary>
        public SystemTask NavigateToSapGuiPage(string title, bool emptyGuiCanvas, LsapiNavMode mode)
        {
            return NavigateToSapGuiPage(null, title, mode);
        }

        /// <summary>Opens the GUI page that waits for a session the GUI opens on its own.</summary>
        internal SystemTask NavigateToEmptySapGuiPage(SapGuiSessionEx waitingSession, LsapiNavMode mode)
        {
            return NavigateToSapGuiPage(waitingSession, null, mode);
        }

        private SystemTask NavigateToSapGuiPage(SapGuiSessionEx session, string title, LsapiNavMode mode)
        {
            Connection connection = FederatedRuntime.INSTANCE?.ActivePrimaryConnection;
            var node = new MutableNode(connection, title, null, null, CanvasAppType.CanvasTabSAPGUI);
            return Navigate(new NavigationContext(node) { NavigationMode = mode, Tag = session });
        }

        /// <summary>The back end resumes the page it suspended last in the canvas of the session.</summary>
        public void OnFoundationResumeLastSuspendedUrl(Connection connection, SessionId sessionId)
        {
            FindCanvasContainer(sessionId)?.ResumeLastSuspendedUrl();
        }

        /// <summary>The back end resumes the given suspended page in the canvas of the session.</summary>
        public void OnFoundationResumeSuspendedUrl(Connection connection, SessionId sessionId, string url, bool toHistory, Postbody postBody)
        {
            FindCanvasContainer(sessionId)?.ResumeSuspendedUrl(connection, url, toHistory, postBody);
        }

        private static ICanvasContainer FindCanvasContainer(SessionId sessionId)
        {
            ICanvasContainer container = sessionId.FetchTab()?.FetchCanvasContainer();
            if (container == null)
            {
                container = sessionId.TryFindPopupWindow()?.CanvasContainer;
            }
            if (container == null)
            {
                Log.Warn("No canvas for session ", sessionId);
            }
            return container;
        }
    }
}
