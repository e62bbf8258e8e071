using System;
using dramevel.nw.nwbc.extension_api.datacontext;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.plugin_api;

namespace dramevel.nw.nwbc.model.api.windowexternal
{
    /// <summary>Runs a script method of the page (callbackObj.callbackMethod(args)) and returns its result.</summary>
    public delegate object ScriptExecutor(object callbackObj, string callbackMethod, object[] args);

    /// <summary>The page's script object (window) a canvas hands to its session.</summary>
    public delegate object ScriptHandler();

    /// <summary>Calls back a data context subscriber; the call is meant for <paramref name="expectedRecipient"/> only.</summary>
    public delegate void CallbackExecutor(object callbackObj, string callbackMethod, Author expectedRecipient);

    /// <summary>
    /// Who reads or writes the data context: the canvas or side panel of a node, or a plug-in. Two authors are equal
    /// when they are of the same kind for the same node id (or plug-in type).
    /// </summary>
    public sealed class Author : IEquatable<Author>
    {
        public enum Kind
        {
            Canvas,
            Sidepanel,
            Plugin,
            Joule,
        }

        private Author(Kind kind, string id)
        {
            AuthorKind = kind;
            Id = id ?? "";
        }

        public Kind AuthorKind { get; }

        public string Id { get; }

        public static Author ForCanvas(Node node) => new Author(Kind.Canvas, node?.Id);

        public static Author ForSidepanel(Node node) => new Author(Kind.Sidepanel, node?.Id);

        public static Author ForJoule(Node node) => new Author(Kind.Joule, node?.Id);

        public static Author ForPlugin(ExtensionInfo extension) => new Author(Kind.Plugin, extension?.ImplementationType?.FullName);

        public bool Equals(Author other) => !ReferenceEquals(other, null) && AuthorKind == other.AuthorKind && Id == other.Id;

        public override bool Equals(object obj) => Equals(obj as Author);

        public override int GetHashCode() => AuthorKind.GetHashCode() ^ Id.GetHashCode();

        public static bool operator ==(Author a, Author b) => ReferenceEquals(a, null) ? ReferenceEquals(b, null) : a.Equals(b);

        public static bool operator !=(Author a, Author b) => !(a == b);

        public override string ToString() => AuthorKind + ":" + Id;
    }

    /// <summary>The page-side event bus (EPCM): pages subscribe to events by namespace and name and raise them.</summary>
    public interface IEpcmApi
    {
        /// <summary>
        /// Raises the event: every subscriber gets (dataObject, sourceId); <paramref name="returnResult"/> takes the
        /// last subscriber's answer. Returns whether any subscriber got it.
        /// </summary>
        bool raiseEvent(string nameSpace, string eventName, object dataObject, object sourceId, object defaultProcessed, ref object returnResult);

        /// <summary>The page's session manager (DSM) with the attribute key it terminates the session with.</summary>
        Dsm dsm { get; }
    }

    /// <summary>The page-side navigation API (L-shape: navigation and shell services around the canvas).</summary>
    public interface ILShapeApi
    {
        /// <summary>A value a page's script hands back to a waiting shell call.</summary>
        object tmpval { get; set; }
    }

    /// <summary>window.external as the shell's pages see it.</summary>
    public interface IWindowExternal
    {
        IEpcmApi epcm { get; }

        ILShapeApi lsapi { get; }
    }

    /// <summary>What a canvas was started with.</summary>
    public interface IStartupInfo : ICloneable
    {
        string StartURL { get; set; }

        /// <summary>The start URL when it carries the session parameters of a server session (else not set).</summary>
        string StartURLWithEsid { get; set; }

        Node Node { get; set; }
    }

    public class StartupInfo : IStartupInfo
    {
        public string StartURL { get; set; }

        public string StartURLWithEsid { get; set; }

        public Node Node { get; set; }

        public object Clone() => MemberwiseClone();

        public override string ToString() => StartURL + " (" + Node + ")";
    }

    /// <summary>
    /// The data context of a canvas as the shell sees it: values in namespaces, written and read by authors, handed to
    /// pages and plug-ins as <see cref="IDataContext"/> facades.
    /// </summary>
    public interface IDataContextInternal
    {
        /// <summary>A page asked the canvas to re-read the data context (asyncRefresh).</summary>
        event EventHandler AsyncRefreshEvent;

        /// <summary>The namespace of the application data of the current canvas node.</summary>
        string NamespaceAppData { get; }

        /// <summary>The namespace describing the current canvas node.</summary>
        string NamespaceNode { get; }

        IDataContext GetComFacade(Author author, CallbackExecutor callbackExecutor);

        void SetCanvasNode(Node node, string url, bool clearAppData, IntPtr canvasHwnd);

        string ToXml(Author author);

        void FromXml(Author author, string xml, bool mergeWithExisting);
    }
}
