/*
 * Canvas is the abstract base for content shown inside a canvas container. Each instance tracks a
 * dispose state and a canvas state, announces changes to them, and resets its session's idle timer
 * when it is built, when a screen completes and on user interaction. A static constructor reads an
 * admin idle timeout from configuration and, if it is positive, starts a self-rescheduling
 * UI-thread task. That task walks every open canvas window, checks each main container's session
 * for idleness, and offers to close, view or ignore it. Subclasses supply creation, navigation,
 * scripting and disposal, and report asynchronous destruction through the protected helpers to the
 * optional callback.
 */
using System;
using System.Windows;
using System.Windows.Automation.Peers;
using dramevel.nw.nwbc.core.implementation.ui.controls;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using dramevel.nw.nwbc.config;

namespace dramevel.nw.nwbc.core.implementation.canvas;

/// <summary>
/// Base class of for all Canvas implementation
/// </summary>
public abstract class Canvas
{
    private ICanvasCallback _canvasCallback;
    protected readonly ICanvasContainer _canvasContainer;

    /// <summary>
    /// Shared counter for building per-instance ids, read and incremented by the _canvasId
    /// initializer below.
    /// </summary>
    private static int __nextFreeCount;

    /// <summary>
    /// Assigned only when the configuration holds a value. Otherwise it keeps the default
    /// TimeSpan.Zero and no idle check is ever scheduled.
    /// </summary>
    private static readonly TimeSpan ADMIN_DEFINED_IDLE_TIMEOUT;

    static Canvas()
    {
        using (Footprint fp = new Footprint())
        {
            int? adminDefinedIdleTimeout = NwbcConfiguration.Instance.GetSinglePropertyValue<int?>(CfgEnums.ADMIN_DEFINED_IDLE_TIMEOUT);
            if (adminDefinedIdleTimeout.HasValue)
            {
                ADMIN_DEFINED_IDLE_TIMEOUT = TimeSpan.FromSeconds(adminDefinedIdleTimeout.Value);
                // A zero or negative setting turns the idle check off.
                if (ADMIN_DEFINED_IDLE_TIMEOUT.TotalMilliseconds > 0)
                {
                    Log.Verbose("Performing admin defined idle check every ", adminDefinedIdleTimeout.Value, " minutes.");
                    ScheduleIdleCheck();
                }
            }
        }
    }

    private static void ScheduleIdleCheck()
    {
        // The check interval is a quarter of the timeout. For example, 600 seconds gives 150000
        // milliseconds, so an idle session is noticed at most about a quarter of the timeout after
        // it passes the limit.
        var idelCheckMillis = (int)(ADMIN_DEFINED_IDLE_TIMEOUT.TotalMilliseconds / 4);
        UI.Thread.BeginRun(CheckAllWindowsForIdleCanvases, idelCheckMillis,
            "idle canvas check task");
    }

    /// <summary>
    /// Runs the idle check once and schedules the next run at the end, which forms a repeating
    /// chain of tasks.
    /// </summary>
    private static void CheckAllWindowsForIdleCanvases(TaskState state, params object[] args)
    {
        using var fp = new Footprint<Verbose>();
        foreach (var canvasWindow in CanvasWindow.OPEN_CanvasWindows)
        {
            foreach (var mainCanvasContainer in canvasWindow.GetAllMainCanvasContainers())
            {
                // Containers without a session have no idle timer to check and are skipped.
                if (mainCanvasContainer.SessionInfo.Session != null)
                {
                    CheckSessionIfIdle(mainCanvasContainer.SessionInfo.Session, mainCanvasContainer);
                }
            }
        }
        // The next pass is scheduled only after this pass returns, including any dialogs it showed
        // and waited on for a result.
        ScheduleIdleCheck();
    }

    private static void CheckSessionIfIdle(Session session, ICanvasContainer canvasContainer)
    {
        Canvas canvas = canvasContainer.Canvas;
        IdleTimer idleTimer = session.IdleTimer;
        var idleTime = idleTimer.IdleTime;
        // A timer set inactive by the ignore choice is skipped by later passes while IsActive
        // stays false.
        if (idleTimer.IsActive && idleTime > ADMIN_DEFINED_IDLE_TIMEOUT)
        {
            Log.Debug("\n^^^vvv^^^ Idle timeout in: ", canvas._canvasId);
            string title = session.Node.DisplayName;
            // Idle time is shown in whole minutes unless that rounds to zero. For example, 100
            // seconds is 1.67 minutes and shows as 2 minutes, while 20 seconds rounds to 0 minutes
            // and shows as 20 seconds instead.
            double idleTimeInMeasurementUnit = Math.Round(idleTime.TotalMinutes);
            var measUnit = Translation.Get(NwbcTextID.SH_MINUTES);
            if (idleTimeInMeasurementUnit <= 0)
            {
                idleTimeInMeasurementUnit = Math.Round(idleTime.TotalSeconds);
                measUnit = Translation.Get(NwbcTextID.SH_SECONDS);
            }
            string message = Translation.Get(NwbcTextID.SH_IDLE_MESSAGE, idleTimeInMeasurementUnit, measUnit);
            string secondaryMessage = null;
            var closeSessionAction = Translation.Get(NwbcTextID.SH_CLOSE_SESSION);
            var viewSessionAction = Translation.Get(NwbcTextID.SH_VIEW_SESSION);
            var ignoreTimeoutAction = Translation.Get(NwbcTextID.SH_IGNORE_IDLE);
            var options = new string[] {closeSessionAction, viewSessionAction,
                ignoreTimeoutAction};
            var model = new MessageDialog.Form(title, message, MessageDialogCanvas.Icon.Information, secondaryMessage, options);
            var shellWindow = (canvasContainer as MainCanvasContainer).FetchShellWindow();
            model.Owner = shellWindow;
            // The result is matched against the translated button labels. A result matching none
            // of them leaves the timer active, so a later pass prompts again.
            string result = MessageDialog.Show(model);
            if (result == closeSessionAction)
            {
                FederatedRuntime.INSTANCE.EvCloseSession(session.Id);
            }
            else if (result == viewSessionAction)
            {
                // Resetting first keeps the next pass from prompting again right away for this
                // session.
                idleTimer.Reset();
                canvasContainer.ParentWindow.Activate();

                // set the tab active
                var tabModel = (canvasContainer as MainCanvasContainer).FetchTab();
                if (tabModel != null)
                {
                    tabModel.FetchViewModel().CurrentTab = tabModel;
                }
            }
            else if (result == ignoreTimeoutAction)
            {
                idleTimer.IsActive = false;
            }
        }
    }

    private CanvasState _canvasState;

    public enum DisposeStateType { None, SynchronouslyDisposeCalled, AsynchronouslyDisposeCalled, Destroyed, DestructionOnHold, DestructionCancelled }
    internal delegate void OnDisposeStateChanged(Canvas canvas, DisposeStateType oldState, DisposeStateType newState);
    internal OnDisposeStateChanged _onDisposeStateChanged;
    private DisposeStateType _disposeState = DisposeStateType.None;
    /// <summary>
    /// The instance field initializer runs once per construction, so ids come out as canvas#0,
    /// canvas#1 and so on across all subclasses.
    /// </summary>
    private string _canvasId = "canvas#" + __nextFreeCount++;

    /// <summary>The container the canvas lives in.</summary>
    public ICanvasContainer GetCanvasContainer()
    {
        return _canvasContainer;
    }

    /// <summary>
    /// A null container is rejected. A null callback is allowed, since every use of _canvasCallback
    /// checks it first.
    /// </summary>
    protected Canvas(ICanvasContainer canvasContainer, ICanvasCallback canvasCallback)
    {
        if (canvasContainer == null)
        {
            throw new ArgumentNullException("canvasContainer");
        }

        _canvasContainer = canvasContainer;
        _canvasCallback = canvasCallback;
        ResetIdleTimeout();
    }

    public DisposeStateType DisposeState
    {
        get { return _disposeState; }
        // The change is logged only when the value differs, but the delegate is called on every
        // assignment, even when the value is the same.
        set
        {
            DisposeStateType oldState = _disposeState;
            _disposeState = value;
            if (oldState != _disposeState)
            {
                Log.Verbose(string.Concat("DisposeState changed for Canvas ", CurrentTitle, "/", CurrentUrl,
                    " from ", oldState, " to ", _disposeState));
            }
            if (_onDisposeStateChanged != null)
            {
                _onDisposeStateChanged(this, oldState, _disposeState);
            }
        }
    }

    public abstract object Create();

    /// <summary>
    /// Initialize <see cref="Canvas"/>.
    /// 
    /// This method is called before <see cref="Create"/>.
    /// </summary>
    public abstract void Initialize();

    /// <summary>
    /// The default path reports SynchronouslyDisposeCalled, disposes, then moves to Destroyed and
    /// notifies the callback. Overrides can instead finish later through the protected helpers
    /// below.
    /// </summary>
    public virtual bool AsyncDispose()
    {
        DisposeState = DisposeStateType.SynchronouslyDisposeCalled;
        Dispose();
        OnAsyncSessionDestroyed();
        return true;
    }

    public abstract void Dispose();

    public virtual bool CanClose()
    {
        return true;
    }

    /// <summary>
    /// The callback is dropped after it is notified, so a canvas reports destruction to it at most
    /// once. The cancel and on-hold helpers keep it.
    /// </summary>
    protected void OnAsyncSessionDestroyed()
    {
        DisposeState = DisposeStateType.Destroyed;
        if (_canvasCallback != null)
        {
            _canvasCallback.OnAsyncSessionDestroyed();
            _canvasCallback = null;
        }
    }

    protected void OnAsyncSessionDestructionCanceled()
    {
        DisposeState = DisposeStateType.DestructionCancelled;
        if (_canvasCallback != null)
        {
            _canvasCallback.OnAsyncSessionDestructionCanceled();
        }
    }

    protected void OnAsyncSessionDestructionOnHold()
    {
        DisposeState = DisposeStateType.DestructionOnHold;
        if (_canvasCallback != null)
        {
            _canvasCallback.OnAsyncSessionDestructionCanceled();
        }
    }

    /// <summary>
    /// Current <see cref="Canvas"/> URL
    /// </summary>
    public abstract string CurrentUrl { get; }

    /// <summary>
    /// Title
    /// </summary>
    public abstract string CurrentTitle { get; }

    public CanvasState CanvasState
    {
        get
        {
            return _canvasState;
        }
        // Assigning the current value does nothing and raises no event.
        set
        {
            if (value != _canvasState)
            {
                CanvasState oldState = _canvasState;
                _canvasState = value;
                Log.Debug("Canvas state changed from ", oldState, " to ", value);
                OnCanvasStateChanged(new CanvasStateChangedEventargs(oldState, value));
            }
        }
    }

    public event EventHandler CanvasStateChanged;

    /// <summary>
    /// Handlers receive a CanvasStateChangedEventargs through the plain EventHandler signature and
    /// must cast it to read the old and new states.
    /// </summary>
    private void OnCanvasStateChanged(CanvasStateChangedEventargs args)
    {
        if (CanvasStateChanged != null)
        {
            CanvasStateChanged(this, args);
        }
    }

    public abstract void AsyncNavigate(string url, NavigationContext context);

    public abstract void OnCreateSessionContext();

    public abstract void OnDisposeSessionContext(bool suspend);

    public abstract void OnHelp();

    public virtual void OnEnterSizeMove() { /* nop */ }

    public virtual void OnExitSizeMove() { /* nop */ }

    public abstract void Refresh();

    public abstract void OnPersonalizeWorkArea();

    public virtual string FavIconUrl { get { return null; } }

    public abstract IntPtr GetCanvasHandle();

    public virtual void OnScreenComplete()
    {
        UserInteraction();
    }
    public abstract event EventHandler ScreenComplete;

    /// <summary>
    /// <p>Returns a reference to the canvas browsers' ActiveX instance. May be null.</p>
    /// <p>NOTE: Calling methods on the browsers ActiveX Instance will not work if the browser content has navigated away from the original source.</p>
    /// </summary>
    public abstract Object ActiveX { get; }

    public abstract String GetContent();
    public abstract String GetFileExtension();

    public abstract void ExecScript(String script);
    public abstract Object ExecScript(Object callbackObj, String callbackMethod, Object[] args);
    public abstract Object GetScriptObject();

    /// <summary>
    /// Without a session a fresh, unshared timer is returned, so resetting it changes no session's
    /// idle time.
    /// </summary>
    private IdleTimer IdleTimer
    {
        get
        {
            Session session = _canvasContainer.SessionInfo.Session;
            return session == null ? new IdleTimer() : session.IdleTimer;
        }
    }

    private void ResetIdleTimeout()
    {
        IdleTimer.Reset();
    }

    public virtual bool ContainsOverlayPopup
    {
        get
        {
            return false;
        }
    }

    /// <summary>
    /// Called from OnScreenComplete, and open to callers that detect input, to restart the
    /// session's idle time.
    /// </summary>
    public void UserInteraction()
    {
        using (Footprint<Verbose> fp = new Footprint<Verbose>(null, "\n^^^^^^^^^ User interaction in: ",
            _canvasId, " / ", _canvasContainer.SessionInfo.Session))
        {
            ResetIdleTimeout();
        }
    }
}

/// <summary>
/// Carries the previous and new CanvasState for CanvasStateChanged handlers.
/// </summary>
internal class CanvasStateChangedEventargs : EventArgs
{
    public CanvasState OldState { get; set; }
    public CanvasState NewState { get; set; }

    public CanvasStateChangedEventargs(CanvasState oldState, CanvasState newState)
    {
        NewState = newState;
        OldState = oldState;
    }
}

/// <summary>
/// Presents the owning element to UI Automation clients as a Pane control.
/// </summary>
internal class CanvasContainerAutomationPeer : FrameworkElementAutomationPeer
{
    public CanvasContainerAutomationPeer(FrameworkElement owner)
        : base(owner)
    { }

    protected override AutomationControlType GetAutomationControlTypeCore()
    {
        return AutomationControlType.Pane;
    }
}
