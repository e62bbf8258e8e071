using System;
using System.Windows;
using dramevel.nw.nwbc.core.implementation.ScreenManager;
using dramevel.nw.nwbc.core.implementation.sapgui;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.sapgui_com.api;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.canvas.sapgui
{
    /// <summary>
    /// The canvas of a GUI transaction: a GUI session (through <see cref="SapGuiController"/>) shown
    /// in a <see cref="SapguiContainerControl"/>. Activation, focus and closing of the tab are passed
    /// on to the session's main frame.
    /// </summary>
    internal partial class SapGuiCanvas : Canvas
    {
        private SapguiContainerControl _control;
        private ISapGuiSession _session;
        private string _url;
        private string _title;

        public SapGuiCanvas(ICanvasContainer canvasContainer, ICanvasCallback canvasCallback) : base(canvasContainer, canvasCallback)
        {
        }

        /// <summary>The main frame window of the session; zero before the session runs.</summary>
        public IntPtr MainFrameHandle => (_session as IScreenshotWindow)?.GetHWND() ?? IntPtr.Zero;

        private string SessionId => _session?.SessionId;

        /// <summary>What the session reports for the status bar (system, client, user, transaction, times).</summary>
        internal SapGuiStatusBarInfo StatusBarInfo => (_session as SapguiSession)?.StatusBarInfo;

        public override object Create()
        {
            _control = new SapguiContainerControl(new System.Drawing.Size(800, 600));
            return _control;
        }

        public override void Initialize()
        {
        }

        /// <summary>Starts the transaction of the URL in a new GUI session, or in the running one.</summary>
        public override void AsyncNavigate(string url, NavigationContext context)
        {
            using (new Footprint(null, "url=", url))
            {
                _url = url;
                _title = context?.Node?.DisplayName;
                var guiUrl = new SapguiUrl(url);
                if (_session != null)
                {
                    SapGuiController.NavigateTo(SessionId, guiUrl);
                    return;
                }

                // A shortcut session (from the command line, the agent or the URL handler) starts its shortcut file; a waiting
                // session takes the session the GUI opened itself.
                if (context?.Tag is SapGuiShortcutSession shortcutSession)
                {
                    _session = SapGuiController.StartSapShortcut(shortcutSession, _canvasContainer.SessionInfo, _canvasContainer.ParentWindow, _control, this);
                }
                else if (context?.Tag is SapGuiWaitingSession waitingSession)
                {
                    _session = SapGuiController.INSTANCE.SetParentForBackendSession(waitingSession, _canvasContainer.SessionInfo, _canvasContainer.ParentWindow, _control, this);
                }
                else
                {
                    _session = SapGuiController.INSTANCE.CreateSession(guiUrl, _canvasContainer.SessionInfo, _canvasContainer.ParentWindow,
                        _control, this, context, null);
                }
                OnScreenComplete();
                ScreenComplete?.Invoke(this, EventArgs.Empty);
            }
        }

        public override void Dispose()
        {
            if (_session != null)
            {
                SapGuiController.INSTANCE.DestroySession(SessionId);
                _session = null;
            }

            _control?.Dispose();
            _control = null;
        }

        public override string CurrentUrl => _url;

        public override string CurrentTitle => (_session as IScreenshotWindow)?.GetTitle() ?? _title;

        public override void OnCreateSessionContext()
        {
        }

        public override void OnDisposeSessionContext(bool suspend)
        {
        }

        public override void OnHelp() => SapGuiController.SendFkey(SessionId, new uint[] { 0x70 });

        public override void Refresh()
        {
            if (_url != null)
            {
                SapGuiController.NavigateTo(SessionId, new SapguiUrl(_url));
            }
        }

        public override void OnPersonalizeWorkArea()
        {
        }

        public override IntPtr GetCanvasHandle() => _control?.Handle ?? IntPtr.Zero;

        public override event EventHandler ScreenComplete;

        public override object ActiveX => _control?.ActiveX;

        public override string GetContent() => CurrentTitle;

        public override string GetFileExtension() => "txt";

        public override void ExecScript(string script)
        {
        }

        public override object ExecScript(object callbackObj, string callbackMethod, object[] args) => null;

        public override object GetScriptObject() => SapGuiController.GetGuiSessionObject(SessionId, MainFrameHandle);

        public override void OnEnterSizeMove() => SapGuiController.OnMainframeSizeMove(SessionId, true);

        public override void OnExitSizeMove() => SapGuiController.OnMainframeSizeMove(SessionId, false);

        /// <summary>The shell window was activated: the main frame takes the focus back.</summary>
        internal void ParentActivated(IntPtr lastFocusedControl) => SapGuiController.OnMainframeActivated(SessionId, lastFocusedControl != IntPtr.Zero);

        internal void ParentDeactivated() => SapGuiController.OnMainframeDeactivated(SessionId);

        /// <summary>Places the focus in the GUI screen; a focus the user did not ask for keeps the group of the last focused element.</summary>
        internal bool SetFocus(FocusAction action, bool explicitFocus, Rect lastFocusedPosition) =>
            SessionId != null && SapGuiController.SetFocus(SessionId, action, !explicitFocus, lastFocusedPosition);

        public class SapGuiCanvasFactory : CanvasFactory
        {
            public override Canvas Create(CanvasContainerBase canvasContainer, CanvasType type, ICanvasCallback canvasCallback) =>
                new SapGuiCanvas(canvasContainer, canvasCallback);

            public override bool NeedsAsyncDispose(Canvas currentCanvas, CanvasAppType currentType, CanvasType newType) => false;
        }
    }
}
