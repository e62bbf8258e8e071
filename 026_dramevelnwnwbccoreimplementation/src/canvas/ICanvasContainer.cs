using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms.Integration;
using dramevel.nw.nwbc.browser.external;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.model.api.runtime;


namespace dramevel.nw.nwbc.core.implementation.canvas
{
    /// <summary>
    /// Contract for a container that hosts one canvas and the session context behind it. EnsureType
    /// switches the kind of hosted application, and the control is then reachable through the
    /// WinForms host, the remote browser host or the WPF Canvas, as ActiveX objects or as the
    /// current control. Navigation, resuming a suspended URL, tab title, system info and lock
    /// status, busy and idle state, and teardown all go through this interface.
    /// </summary>
    public interface ICanvasContainer
    {
        void CreateSessionContext(Node node, SessionId callingSessionId, string url);
        void DisposeSessionContext(bool suspend);
        void EnsureType(CanvasAppType type);
        /// <summary>
        /// Does the same as EnsureType but also hands back the resulting control, untyped, so the
        /// caller must cast it.
        /// </summary>
        object EnsureTypeAndReturnCanvasControl(CanvasAppType type);

        double ActualWidthWnd { get; }
        double ActualHeightWnd { get; }
        WindowsFormsHost WinHost { get; }
        RemoteBrowserHost RemoteBrowserHost { get; }
        Canvas Canvas { get; }
        CanvasWindow ParentWindow { get; }
        CanvasAppType CanvasAppType { get; }
        object CanvasControlActiveX { get; }
        object SelectedSidepanelCanvasControlActiveX { get; }
        object CurrentCanvasControl { get; }
        FrameworkElement FrameworkElement { get; }
        void OpenSidepanel();
        int NumberOfSidepanels { get; }
        dramevel.nw.nwbc.model.api.windowexternal.ISessionInfo SessionInfo { get; }
        CanvasContainerBase.LastNavigationParameters LastNavigatedPoint { get; set; }
        string StartUrl { get; }
        string NodeId { get; }
        string CurrentUrl { get; }
        string Content { get; }
        string FileExtension { get; }

        event CanvasContainerBase.NodeHighlightedHandler NodeNavigated;

        void AsyncEmpty();
        void SetTabAppClosed(bool value);
        void SetTabTitle(string text, bool? explicitly, string optionalNodeId);
        void SetTabSystemInfo(SystemInfoData systemInfoData);
        void SetLockStatus(string tooltip);
        /// <summary>
        /// Both navigation overloads return an ICanvasContainer, and nothing in this contract says
        /// it is the same instance, so callers should continue with the returned container.
        /// </summary>
        ICanvasContainer AsyncNavigate(Node node);
        ICanvasContainer AsyncNavigate(NavigationContext navigationContext);
        void Renavigate();
        void ResumeLastSuspendedUrl();
        /// <summary>
        /// Unlike ResumeLastSuspendedUrl, this overload lets the caller choose the connection, the
        /// URL, whether it goes into history, and the post body.
        /// </summary>
        void ResumeSuspendedUrl(Connection connection, string url2Resume, bool toHistory, Postbody postBody);
        void PersonalizeWorkArea();
        void Help();
        bool IsDirty();
        void DisposeCore();
        void CloseTab();

        void SetBusy();
        void SetIdle();
    }
}
