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
        public string SaplogonDescrProperty { get; set; }

        /// <summary>Completes a navigation context from the back end (target URL, application type); true when it did.</summary>
        public abstract bool Resolve(ref NavigationContext context);

        /// <summary>Reads the navigation menus of the back end again.</summary>
        public abstract void ReloadNavigationTree();

        /// <summary>The tags of the fields of one GUI screen, as the back end sends them.</summary>
        public abstract string RequestTagInfo(string programName, string screenNumber);

        /// <summary>Converts field values between their external and internal forms on the back end.</summary>
        public abstract string RequestExtIntConversion(string queryString, string fieldsXml);
    }
}
