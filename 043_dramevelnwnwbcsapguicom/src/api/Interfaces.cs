using System;
using System.Security;
using System.Windows.Forms;
using dramevel.nw.nwbc.pipelib.NamedPipes.Utils;

namespace dramevel.nw.nwbc.sapgui_com.api
{
    /// <summary>Receives the events of a GUI session.</summary>
    public interface ISessionListener
    {
        void OnEventSessionCreated(string sessionId, ISapguiEvent msg, IntPtr hWndMainFrame);
        void OnEventSessionCreatedFailed(string sessionId, ISapguiEvent msg, IntPtr hWndMainFrame, HRESULT.T hr);
        void OnEventSessionDestroyed(string sessionId, HRESULT.T hr);
        void OnEventRequestStarted(string sessionId, ISapguiEvent msg);
        void OnEventRequestEnded(string sessionId, ISapguiEvent msg);
        void OnEventSubscribedHotkeyPressed(string sessionId, ISapguiEvent msg);
        void OnEventTabOut(string sessionId, ISapguiEvent msg);
        void OnEventModalDeActivated(string sessionId, ISapguiEvent msg);
        void OnEventFKeySent(string sessionId, ISapguiEvent msg);
        void OnEventInvokeLSAPI(string sessionId, ISapguiEvent msg);
        void OnEventInvokeLSAPI_Answer(ISapguiEvent @event, ref EncodedParameterMap map);
        void OnEventSetForegroundWindow(string sessionId, ISapguiEvent msg);
        void OnEventUpdateSessionMessage(string sessionId, ISapguiEvent msg);
        void OnEventScriptingStateChanged(string sessionId, ISapguiEvent msg);
        void OnEventNewBackendSessionReceived(string sessionId, ISapguiEvent msg);
        void OnShutdown(string sessionId, string reason);
    }

    /// <summary>A GUI session as the shell holds it.</summary>
    public interface ISapGuiSession
    {
        string SessionId { get; }
    }

    /// <summary>What the environment asks of the shell: session objects for sessions the GUI opens itself, and host controls.</summary>
    public interface ISapguiSessionService
    {
        SapguiSession GetNewSession(IntPtr hWndMainFrame);
        SapguiSession GetNewWaitingSession();
        SapguiWrapper CreateWrapper(Control parent);
        void DisposeWrapper(SapguiWrapper wrapper);
        void HideWrapper(SapguiWrapper wrapper, IntPtr wrapperHandle);
    }

    /// <summary>Told when the link to the GUI host goes up or down.</summary>
    public interface IPipeListener
    {
        void OnPipeUpAndRunning(int protocolVersion, int productVersion);
        void OnPipesShutdown(string reason);
    }

    /// <summary>Told the outcome of the host's dialogs that create or edit landscape entries.</summary>
    public interface ISapGuiLogonDialogListener
    {
        void OnConnectionEntryCreated(ISapguiEvent msg);
        void OnConnectionEntryModified(ISapguiEvent msg);
        void OnShortcutEntryCreated(ISapguiEvent msg);
        void OnShortcutEntryModified(ISapguiEvent msg);
    }

    /// <summary>A connection that can give a GUI session a logon ticket.</summary>
    public interface ISapGuiSso2
    {
        SecureString GetSso2Cookie(string url);
        LogonTicketType GetSapguiLogonTicket(SapguiUrl url, string client, string systemId, out SecureString logonTicket);
    }
}
