using System.Threading;

namespace dramevel.nw.nwbc.model.api
{
    /// <summary>Identifies a shell window, so canvases and logons can be tied to the window they belong to.</summary>
    public class CanvasWindowId
    {
        private static int _last;

        public CanvasWindowId()
        {
            Value = Interlocked.Increment(ref _last);
        }

        public int Value { get; }

        public override string ToString() => "CanvasWindow#" + Value;
    }

    /// <summary>How a GUI logon uses secure network communication and single sign-on.</summary>
    public enum SncSsoLogonMode
    {
        Automatic,
        OFF,
        SncNoSso,
    }
}
