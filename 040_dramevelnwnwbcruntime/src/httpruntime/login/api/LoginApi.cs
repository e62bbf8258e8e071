using System;
using dramevel.nw.nwbc.httpruntime.login.backend;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.httpruntime.login.api
{
    /// <summary>How far a logon got; the states after STARTED say why it ended without success.</summary>
    public enum LogonState
    {
        STARTED,
        SUCCEEDED,
        CANCELED,
        ConnectionUnreachable,
        Failed,
        Cancelled = CANCELED,
    }

    public class LoginEventArgs : EventArgs
    {
        public LoginEventArgs(ConnectionStatus status)
        {
            Status = status;
        }

        public ConnectionStatus Status { get; }
    }

    public delegate void LoginEventHandler(object sender, LoginEventArgs e);

    public class LoginCanceledEventArgs : EventArgs
    {
        public LoginCanceledEventArgs(string reason)
        {
            Reason = reason;
        }

        public string Reason { get; }
    }

    public delegate void LoginCanceledEventHandler(object sender, LoginCanceledEventArgs e);

    /// <summary>Logs on to a connection with the data given and tells how it went.</summary>
    public interface ILogin
    {
        ILoginData LoginData { get; set; }

        bool IsLoggedIn { get; }

        void Logon(ILoginData loginData);
    }

    /// <summary>The control (a browser) that shows the back end's logon page.</summary>
    public interface ILoginControl : ILogin
    {
        event EventHandler OnLoggedIn;

        event EventHandler OnLoginProcessStarted;

        event LoginCanceledEventHandler OnLoginCancelled;

        void CreateBrowser();

        void DestroyBrowser();
    }

    /// <summary>The window a logon runs in; it ends (OnLoginEnded) when it closes.</summary>
    public interface ILoginUi
    {
        LogonState LogonState { get; set; }

        event LoginEventHandler OnLoginEnded;

        void SetTitle(string title);

        ILoginControl GetLoginControl();

        void CreateBrowser();

        void Show();

        /// <summary>Shows the window modally (returns when it closed).</summary>
        void ShowDialog();

        void Close();

        event EventHandler Closed;
    }
}
