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
}

namespace dramevel.nw.nwbc.runtime.implementation
{
    /// <summary>
    /// The further callbacks a shell offers (the desktop agent has none of them): the runtime tells it when a
    /// logon finished, shows the busy cursor while it logs on, hands the logon data on to the desktop agent and opens
    /// a shell window for a logon that has none.
    /// </summary>
    public interface IShellUiCallback : IUiCallback
    {
        model.api.CanvasWindowId CreateNewShellWindow();

        void StartupFinished(model.api.runtime.Connection connection, string error);

        void SetBusyCursor(bool b);

        void NdaSetLoginData(object loginData);
    }
}
