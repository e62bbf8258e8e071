using System;
using System.Text;
using System.Threading;

namespace dramevel.nw.nwbc.model.api.runtime
{
    /// <summary>One navigation request: the node to open, how to open it and what to send.</summary>
    public partial class NavigationContext
    {
        public NavigationContext(Node node)
        {
            Node = node;
            NavigationMode = node?.NavigationMode ?? LsapiNavMode.Default;
            PutToHistory = true;
        }

        public Node Node { get; set; }

        public LsapiNavMode NavigationMode { get; set; }

        public Postbody Postbody { get; set; }

        /// <summary>The URL the navigation started with, when it differs from the node's.</summary>
        public string StartUrl { get; set; }

        /// <summary>Anything the caller passes along (for example the GUI session of a shortcut).</summary>
        public object Tag { get; set; }

        public SessionId CallingSessionId { get; set; }

        public bool IsResolved { get; set; }

        public bool KeepAlive { get; set; }

        public bool PutToHistory { get; set; }

        public bool SuspendCurrentSession { get; set; }

        public bool KeepCurrentHighlighting { get; set; }

        public string TerminationAttrKey { get; set; }

        public override string ToString() => NavigationMode + " " + Node;
    }

    /// <summary>Identifies a session (a tab, side panel or popup window's application).</summary>
    public class SessionId
    {
        private static int _last;

        public SessionId()
        {
            Value = Interlocked.Increment(ref _last);
        }

        public int Value { get; }

        public override bool Equals(object obj) => obj is SessionId other && other.Value == Value;

        public override int GetHashCode() => Value;

        public override string ToString() => "Session" + Value;
    }

    /// <summary>The body of a POST navigation, kept as form text (name=value&amp;...).</summary>
    public class Postbody
    {
        private readonly StringBuilder _body;

        public Postbody(string body)
        {
            _body = new StringBuilder(body ?? "");
        }


        public void Append(string text) => _body.Append(text);

        /// <summary>The body as readable query text (URL decoded).</summary>
        public string AsStringQuery => Uri.UnescapeDataString(_body.ToString().Replace('+', ' '));

        public override string ToString() => _body.ToString();
    }
}
