using dramevel.nw.nwbc.uiutil.api;

namespace dramevel.nw.nwbc.model.api.windowexternal
{
    /// <summary>What a canvas container runs: its session and what it was started with.</summary>
    public interface ISessionInfo
    {
        Session Session { get; set; }

        IStartupInfo StartupInfo { get; }

        /// <summary>Forgets the session and the startup data.</summary>
        void Clear();
    }

    public class SessionInfo : ISessionInfo
    {
        public Session Session { get; set; }

        public IStartupInfo StartupInfo { get; private set; } = new StartupInfo();

        public void Clear()
        {
            Session = null;
            StartupInfo = new StartupInfo();
        }

        public override string ToString() => "SessionInfo(" + Session + ", " + StartupInfo + ")";
    }
}
