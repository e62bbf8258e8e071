using dramevel.nw.nwbc.httpruntime.login.api;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.runtime.implementation
{
    /// <summary>
    /// What the runtime asks of the program that hosts it (the shell or the desktop agent): the runtime registers
    /// itself, and a logon asks for the screen that shows the back end's logon page (null when the host has none).
    /// </summary>
    public interface IUiCallback
    {
        void SetRuntime(FederatedRuntime federatedRuntime);

        ILoginUi GetLoginUi(Connection connection);
    }

    /// <summary>
    /// The further callbacks a shell offers (the desktop agent has none of them): the runtime tells it when a
    /// logon finished, shows the busy cursor (and before the first shell window a waiting window) while it logs on,
    /// shares logons with other shell processes through the desktop agent, asks for proxy credentials, opens a shell
    /// window for a logon that has none, closes the canvas of a session it closed and searches the desktop.
    /// </summary>
    public interface IShellUiCallback : IUiCallback
    {
        model.api.CanvasWindowId CreateNewShellWindow();

        void StartupFinished(model.api.runtime.Connection connection, string error);

        void SetBusyCursor(bool b);

        void NdaSetLoginData(object loginData);

        /// <summary>Closes the tab or popup window of a session the runtime closed.</summary>
        void CloseCanvas(model.api.runtime.SessionId sessionId);

        /// <summary>Shows a waiting window with the text while a logon runs before any shell window is open.</summary>
        void ShowPreloadingWindow(string loadingData);

        void HidePreloadingWindow();

        /// <summary>The state of the connection in the shell processes the desktop agent knows.</summary>
        model.api.runtime.ConnectionState NdaGetConnectionState(string name);

        /// <summary>The logon data of the connection another shell process logged on with; null when there is none.</summary>
        object NdaGetLoginData(string connectionName);

        /// <summary>Takes over the cookies another shell process holds for the URL on the connection.</summary>
        bool NdaGetCookiesForUrl(string connectionName, string url);

        /// <summary>Asks the user for the user and password the proxy wants.</summary>
        void UserPasswordNeeded(ref string user, ref System.Security.SecureString password, out bool dataConfirmed);

        /// <summary>Searches the desktop for the text (the speed bar's desktop search).</summary>
        void StartDesktopSearch(string query);
    }
}
