using System;
using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;

// The HTTP runtime's connection: its callers name it httpruntime.core.HttpConnection; it sits in the model assembly
// because the GUI layer's connections derive from it too.
namespace dramevel.nw.nwbc.httpruntime.core
{
    /// <summary>An HTTP connection (ABAP, portal or Fiori): its logon URL and single sign-on settings come from the service.</summary>
    public abstract class HttpConnection : PrimaryConnection
    {
        protected HttpConnection(string name, Runtime runtime, ILandscapeItem landscapeService) : base(name, runtime, landscapeService)
        {
            Type = ConnectionType.HTTP;
        }

        public virtual string LoginUrl => Url;

        public bool IsFiori => Type == ConnectionType.FIORI || LandscapeService is LandscapeServiceFiori;

        public string SsoParameter => (LandscapeService as LandscapeServiceNwbc)?.SsoParameter;

        public bool SncNoSso { get; set; }

        /// <summary>Set when the logon must be repeated (for example after the session timed out).</summary>
        public bool ReconnectNeeded { get; set; }

        /// <summary>The description of the system entry of the GUI logon that belongs to this connection, if any.</summary>
        public string SaplogonDescrProperty => LandscapeService?.GetPropertyValue(CfgEnums.SAPGUI_LOGON_DESCRIPTION) as string;

        /// <summary>Completes a navigation context from the back end (target URL, application type); true when it did.</summary>
        public abstract bool Resolve(ref NavigationContext context);

        /// <summary>Reads the navigation menus of the back end again.</summary>
        public abstract void ReloadNavigationTree();

        /// <summary>The tags of the fields of one GUI screen, as the back end sends them.</summary>
        public abstract string RequestTagInfo(string programName, string screenNumber);

        /// <summary>Converts field values between their external and internal forms on the back end.</summary>
        public abstract string RequestExtIntConversion(string queryString, string fieldsXml);

        /// <summary>The root of the connection's navigation tree; null while none is loaded.</summary>
        public RootNode Root { get; protected set; }

        public override Node FindNode(string id) => Root?.GetNodeById(id);

        /// <summary>
        /// The URL parameters that tell the back end's logon page about this client (its program version and
        /// operating system), ending with '&amp;' like the parameters they are appended to.
        /// </summary>
        public static string AppendClientInfoToUrl() =>
            "client_version=" + Uri.EscapeDataString(typeof(HttpConnection).Assembly.GetName().Version.ToString()) +
            "&client_os=" + Uri.EscapeDataString(Environment.OSVersion.VersionString) + "&";

        /// <summary>Resolves the request's URL on this connection and has the shell navigate to the target.</summary>
        public void ResolveAndNavigate(NavTargetResolvingRequest request)
        {
            var node = new MutableNode(this, request.Url, "mutable#" + request.Url, request.Url, CanvasAppType.CANVAPP_TYPE_CLASSICAL);
            var context = new NavigationContext(node) { NavigationMode = request.NavigationMode };
            Resolve(ref context);
            model.runtime.RuntimeServices.UiCallbacks?.NavigateInUi(context);
        }
    }

    /// <summary>A URL of the back end to be resolved to a navigation target, with the window mode to open it in.</summary>
    public class NavTargetResolvingRequest
    {
        public NavTargetResolvingRequest(string url, LsapiNavMode navigationMode)
        {
            Url = url;
            NavigationMode = navigationMode;
        }

        public string Url { get; }

        public LsapiNavMode NavigationMode { get; }
    }

    /// <summary>The root of a connection's navigation tree.</summary>
    public class RootNode : MutableNode
    {
        public RootNode(Connection connection) : base(connection, connection?.Name, "ROOT", null, CanvasAppType.None)
        {
        }

        /// <summary>The node of the tree with the id (depth first); null when the tree has none.</summary>
        public Node GetNodeById(string id) => Find(this, id);

        private static Node Find(Node node, string id)
        {
            foreach (Node child in node.Children)
            {
                Node found = child.Id == id ? child : Find(child, id);
                if (found != null)
                {
                    return found;
                }
            }
            return null;
        }

        /// <summary>The entries of the favourites menu of the tree.</summary>
        public List<Node> GetFavoritesMenuChildren() => FilterChildren(FilterFlags.OnlyFavorites | FilterFlags.ShowFavorites).ToList();
    }
}
