using System;
using dramevel.nw.nwbc.httpruntime.login.api;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.runtime.implementation
{
    /// <summary>A logon to a connection ended without success; <see cref="State"/> says why.</summary>
    public class LogonUnsuccessfulException : Exception
    {
        public LogonUnsuccessfulException(Connection connection, LogonState state, string message) : base(message)
        {
            Connection = connection;
            State = state;
        }

        public Connection Connection { get; }

        public LogonState State { get; }
    }
}
