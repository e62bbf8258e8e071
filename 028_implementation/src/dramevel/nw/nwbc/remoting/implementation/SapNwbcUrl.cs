using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;
using System.Text;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.remoting.implementation
{
    /// <summary>
    /// SAPNWBC URL object.
    /// </summary>
    [Serializable]
    public class SapNwbcUrl
    {
        #region Constants

        /// <summary>
        /// The new protocol
        /// </summary>
        public const string NEW_PROTOCOL = "sap-nwbc://";

        /// <summary>
        /// The client query argument
        /// </summary>
        private const string SAP_CLIENT_QUERY_ARG = "sap-client";
        /// <summary>
        /// The user query argument
        /// </summary>
        private const string SAP_USER_QUERY_ARG = "sap-user";
        /// <summary>
        /// The password query argument
        /// </summary>
        private const string SAP_PASSWORD_QUERY_ARG = "sap-password";
        /// <summary>
        /// The language query argument
        /// </summary>
        private const string SAP_LANGUAGE_QUERY_ARG = "sap-language";
        #endregion

        #region Fields
        /// <summary>
        /// The URL
        /// </summary>
        private readonly string _url;
        /// <summary>
        /// The connection type
        /// </summary>
        private ConnectionType _connectionType;
        /// <summary>
        /// The login URL
        /// </summary>
        private string _loginUrl;
        /// <summary>
        /// The intent
        /// </summary>
        private string _intent;

        /// <summary>
        /// The login URL is maybe navigation URL
        /// </summary>
        private bool _loginUrlIsMaybeNavigationUrl;
        /// <summary>
        /// The relative navigate path
        /// </summary>
        private string _relativeNavigatePath;
        /// <summary>
        /// The user
        /// </summary>
        private string _user;
        /// <summary>
        /// The password
        /// </summary>
        private SecureString _password;

        /// <summary>
        /// The ssoparameter.
        /// </summary>
        private string _ssoParameter;

        /// <summary>
        /// The reentrance ticket
        /// </summary>
        private string _reentranceTicket;
        /// <summary>
        /// The open application window
        /// </summary>
        private bool _openAppWindow;
        /// <summary>
        /// The abap client
        /// </summary>
        private string _abapClient;
        /// <summary>
        /// The R3 transaction
        /// </summary>
        private string _r3Transaction;
        
        /// <summary>
        /// The URL parameters, not qualified because of property of same name
        /// </summary>
        private UrlQuery _URLParams = new UrlQuery();

        /// <summary>
        /// The WDA client type
        /// </summary>
        private WdaClientType _wdaClientType;
        /// <summary>
        /// The type of the target
        /// </summary>
        private TargetType _targetType;
        /// <summary>
        /// The server relative path
        /// </summary>
        private string _serverRelativePath;

        /// <summary>
        /// <c>true</c> iff when resolving the URL to some actual final URL or some object target we need to communicate with
        /// the endpoint server
        /// </summary>
        private bool _needsResolution;

        /// <summary>
        /// The proxy user
        /// </summary>
        private string _proxyUser;
        /// <summary>
        /// The proxy password
        /// </summary>
        private SecureString _proxyPassword;
        /// <summary>
        /// The proxy server
        /// </summary>
        private string _proxyServer;
        /// <summary>
        /// The proxy port
        /// </summary>
        private string _proxyPort;
        /// <summary>
        /// The proxy secure server
        /// </summary>
        private string _proxySecureServer;
        /// <summary>
        /// The proxy secure port
        /// </summary>
        private string _proxySecurePort;
        
        #endregion

        #region Constructors
        /// <summary>
        /// Generic constructor. Use when initializing properties manually.
        /// </summary>
        public SapNwbcUrl()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SapNwbcUrl"/> class.
        /// </summary>
        /// <param name="url">The complete URI to parse.</param>
        /// <exception cref="System.ArgumentException">Unknown protocol: " + url</exception>
        public SapNwbcUrl(string url)
        {
            // The raw link is kept as given, including any credentials. A null link throws from
            // StartsWith below, not the ArgumentException.
            _url = url;

            if (url.StartsWith(NEW_PROTOCOL))
            {
                // The type is set to Abap before any option is parsed. A user given in the options
                // is upper-cased unless a connection= option earlier in the same list switched the
                // type first.
                ConnectionType = ConnectionType.Abap;
                New_ParseUrl(url);
            }
            else
            {
                throw new ArgumentException("Unknown protocol: " + url);
            }
        }
        #endregion

        /// <summary>
        /// Returns a <see cref="System.String"/> that represents this instance.
        /// </summary>
        /// <returns>A <see cref="System.String"/> that represents this instance.</returns>
        public override string ToString()
        {
            // The password is only shown as asterisks when it is present, and the reentrance
            // ticket goes through SecureCookieString.
            return string.Format(
                "Url: {0}, ConnectionType: {1}, LoginUrl: {2}, LoginUrlIsMaybeNavigationUrl: {3}, RelativeNavigatePath: {4}, User: {5}, Password: {6}, ReentranceTicket: {7}, OpenAppWindow: {8}, AbapClient: {9}",
                MaskConnectionOptions(_url),
                _connectionType,
                MaskPassword(_loginUrl),
                _loginUrlIsMaybeNavigationUrl,
                _relativeNavigatePath,
                _user,
                _password != null ? "********" : "",
                _reentranceTicket.SecureCookieString(),
                _openAppWindow,
                _abapClient);
        }

        #region Properties
        /// <summary>
        /// Gets the complete URL.
        /// </summary>
        /// <value>The complete URL.</value>
        public string CompleteUrl
        {
            get { return _url; }
        }

        /// <summary>
        /// Gets or sets the proxy user.
        /// </summary>
        /// <value>The proxy user.</value>
        public string ProxyUser
        {
            get { return _proxyUser; }
            set
            {
                Log.Verbose("ProxyUser=", value, " was:", _proxyUser);
                _proxyUser = value;
                // Any assignment, including null, marks the link as carrying its own proxy
                // settings, and the flag is never cleared.
                HasProxySettings = true;
            }
        }

        /// <summary>
        /// Gets or sets the proxy password.
        /// </summary>
        /// <value>The proxy password.</value>
        public SecureString ProxyPassword
        {
            get { return _proxyPassword; }
            set
            {
                Log.Verbose("ProxyPassword=***");
                _proxyPassword = value;
                HasProxySettings = true;
            }
        }

        /// <summary>
        /// Gets or sets the proxy server.
        /// </summary>
        /// <value>The proxy server.</value>
        public string ProxyServer
        {
            get { return _proxyServer; }
            set
            {
                Log.Verbose("ProxyServer=", value, " was:", _proxyServer);
                _proxyServer = value;                
                HasProxySettings = true;
            }
        }

        /// <summary>
        /// Gets or sets the proxy port.
        /// </summary>
        /// <value>The proxy port.</value>
        public string ProxyPort
        {
            get { return _proxyPort; }
            set
            {
                Log.Verbose("ProxyPort=", value, " was:", _proxyPort);
                _proxyPort = value;
                HasProxySettings = true;
            }
        }

        /// <summary>
        /// Gets or sets the proxy (SSL enabled) server.
        /// </summary>
        /// <value>The proxy secure server.</value>
        public string ProxySecureServer
        {
            get { return _proxySecureServer; }
            set
            {
                Log.Verbose("ProxySecureServer=", value, " was:", _proxySecureServer);
                _proxySecureServer = value;
                HasProxySettings = true;
            }
        }

        /// <summary>
        /// Gets or sets the (SSL enabled) proxy port.
        /// </summary>
        /// <value>The proxy secure port.</value>
        public string ProxySecurePort
        {
            get { return _proxySecurePort; }
            set
            {
                Log.Verbose("ProxySecurePort=", value, " was:", _proxySecurePort);
                _proxySecurePort = value;
                HasProxySettings = true;
            }
        }

        /// <summary>
        /// The flag that determines whether the connection is an OSS connection.
        /// </summary>
        /// <value><c>true</c> when the connection is to the OSS network, <c>false</c> otherwise</value>
        public bool IsOssConnection
        {
            get { return _isOssConnection; }
            set
            {
                Log.Verbose("IsOssConnection=", value, " was:", _isOssConnection);
                _isOssConnection = value;
            }
        }

        /// <summary>
        /// Gets the destination host used by the GuiService interface on server side.
        /// </summary>
        /// <value>The name of the destination host used by the GuiService interface on server side.</value>
        public string GuiServiceHost
        {
            get { return _guiservicehost; }
        }

        /// <summary>
        /// Indicates whether this url has specific proxy settings.
        /// </summary>
        /// <value><c>true</c> when this url has specific proxy settings, <c>false</c> otherwise</value>
        public bool HasProxySettings { get; private set; }

        /// <summary>
        /// Gets or sets the type of the connection.
        /// </summary>
        /// <value>The type of the connection.</value>
        public ConnectionType ConnectionType
        {
            get { return _connectionType; }
            set
            {
                Log.Verbose("ConnectionType=", value, " was:", _connectionType);
                this._connectionType = value;
            }
        }

        /// <summary>
        /// Gets or sets the login URL to the ice webservice.
        /// </summary>
        /// <value>The login URL.</value>
        public string LoginUrl
        {
            get { return _loginUrl; }
            set
            {
                Log.Verbose("LoginUrl=", MaskPassword(value), " was:", MaskPassword(_loginUrl));
                _loginUrl = value;
            }
        }

        /// <summary>
        /// Gets or sets the intent for FLP.
        /// </summary>
        /// <value>The intent.</value>
        public string Intent
        {
            get { return _intent; }
            set
            {
                Log.Verbose("Intent=", value, " was:", _intent);
                _intent = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether [login URL is maybe navigation URL].
        /// Indicates whether the login url might also be a valid sapnavigation root url. When true it will be used as fallback when attempts to find a sap-navigation host fail. This enables usecases like SSO into proxied host or webapp.
        /// </summary>
        /// <value>
        /// <c>true</c> if [login URL is maybe navigation URL]; otherwise, <c>false</c>.
        /// </value>
        public bool LoginUrlIsMaybeNavigationUrl
        {
            get { return _loginUrlIsMaybeNavigationUrl; }
            set
            {
                Log.Verbose("LoginUrlIsMaybeNavigationUrl=", value, " was:", _loginUrlIsMaybeNavigationUrl);
                _loginUrlIsMaybeNavigationUrl = value;
            }
        }

        /// <summary>
        /// Gets or sets the relative navigation path.
        /// </summary>
        /// <value>The relative navigate path.</value>
        public string RelativeNavigatePath
        {
            get { return _relativeNavigatePath; }
            set
            {
                Log.Verbose("RelativeNavigatePath=", value, " was:", _relativeNavigatePath);
                _relativeNavigatePath = value;
            }
        }

        /// <summary>
        /// Gets or sets the user.
        /// </summary>
        /// <value>The user.</value>
        public string User
        {
            get { return _user; }
            set
            {
                // Adjust only in 7.40, for older releases, correct behavior already implemented in every calling client
                if (ConnectionType == ConnectionType.Abap)
                {
                    Log.Verbose("User=", value, " was:", _user, " (enforced uppercase due to ABAP connection)");
                    if (value.IsSet())
                        value = value.ToUpperInvariant();
                }
                else
                {
                    Log.Verbose("User=", value, " was:", _user);
                }
                _user = value;
                // Setting the user also sets sap-user in URLParams, so it reappears in the login
                // URL built from those parameters.
                URLParams[SAP_USER_QUERY_ARG] = value;
            }
        }

        /// <summary>
        /// Gets or sets the ssoparameter.
        /// </summary>
        /// <value>The ssoparameter.</value>
        public string SsoParameter
        {
            get { return _ssoParameter; }
            set { _ssoParameter = value; }
        }

        /// <summary>
        /// Gets or sets the password.
        /// </summary>
        /// <value>The password.</value>
        public SecureString Password
        {
            get { return _password; }
            set
            {
                Log.Verbose("Password=***");
                _password = value;
                // The password goes into URLParams as plain text. This is why URLParams and
                // LoginUrl are passed through MaskPassword before logging.
                URLParams[SAP_PASSWORD_QUERY_ARG] = value.AsString();
            }
        }


        /// <summary>
        /// Gets or sets the reentrance ticket.
        /// </summary>
        /// <value>The reentrance ticket.</value>
        public string ReentranceTicket
        {
            get { return _reentranceTicket; }
            set
            {
                Log.Verbose("ReentranceTicket=" + _reentranceTicket.SecureCookieString());
                _reentranceTicket = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether [open application window].
        /// </summary>
        /// <value>
        /// <c>true</c> if [open application window]; otherwise, <c>false</c>.
        /// </value>
        public bool OpenAppWindow
        {
            get { return _openAppWindow; }
            set
            {
                Log.Verbose("OpenAppWindow=", value, " was:", _openAppWindow);
                _openAppWindow = value;
            }
        }

        /// <summary>
        /// Gets or sets the language.
        /// </summary>
        /// <value>The language.</value>
        public string Language
        {
            get { return _language; }
            set
            {
                Log.Verbose("Language=", value, " was:", _language);
                _language = value;
                // The language is mirrored into URLParams as sap-language.
                URLParams[SAP_LANGUAGE_QUERY_ARG] = value;
            }
        }

        /// <summary>
        /// Gets or sets the abap client.
        /// </summary>
        /// <value>The abap client.</value>
        public string AbapClient
        {
            get { return _abapClient; }
            set
            {
                Log.Verbose("AbapClient=", value, " was:", _abapClient);
                _abapClient = value;
                // The client is mirrored into URLParams as sap-client.
                URLParams[SAP_CLIENT_QUERY_ARG] = value;
            }
        }

        /// <summary>
        /// Gets or sets the name of the r3 transaction.
        /// </summary>
        /// <value>The name of the r3 transaction.</value>
        public string R3Transaction
        {
            get { return _r3Transaction; }
            set
            {
                Log.Verbose("R3Transaction=", value, " was:", _r3Transaction);
                _r3Transaction = value;
            }
        }

        
        /// <summary>
        /// Gets or sets the URL parameter dictionary.
        /// </summary>
        /// <value>URL parameters as key/value pairs</value>
        public UrlQuery URLParams
        {
            get { return _URLParams; }
            set
            {
                Log.Verbose("URLParams=", MaskPassword(value == null ? null : value.ToString()),
                            " was:", MaskPassword(_URLParams == null ? null : _URLParams.ToString()));
                // The whole dictionary is replaced. Fields that were filled earlier from the old
                // parameters keep their values.
                _URLParams = value;
            }
        }

        /// <summary>
        /// Gets or sets the type of the web dynpro client.
        /// </summary>
        /// <value>The type of the web dynpro client.</value>
        public WdaClientType WdaClientType
        {
            get { return _wdaClientType; }
            set
            {
                Log.Verbose("WdaClientType=", value, " was:", _wdaClientType);
                _wdaClientType = value;
            }
        }



        /// <summary>
        /// Gets or sets the type of the target.
        /// </summary>
        /// <value>The type of the target.</value>
        public TargetType TargetType
        {
            get { return _targetType; }
            set
            {
                Log.Verbose("TargetType=", value, " was:", _targetType);
                _targetType = value;
            }
        }

        /// <summary>
        /// Gets or sets the server relative path.
        /// </summary>
        /// <value>The server relative path.</value>
        public string ServerRelativePath
        {
            get { return _serverRelativePath; }
            set
            {
                Log.Verbose("ServerRelativePath=", value, " was:", _serverRelativePath);
                _serverRelativePath = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether when resolving the URL to some actual final URL or some object target we need to communicate with the endpoint server
        /// </summary>
        /// <value><c>true</c> iff we need to communicate with the endpoint server; otherwise, <c>false</c>.</value>
        public bool NeedsResolution
        {
            get { return _needsResolution; }
            set
            {
                Log.Verbose("NeedsResolution=", value, " was:", _needsResolution);
                _needsResolution = value;
            }
        }        
        #endregion

        #region Public Methods
        /// <summary>
        /// Determines if two URLs are the same Authority or not
        /// </summary>
        /// <param name="url1">The URL1.</param>
        /// <param name="url2">The URL2.</param>
        /// <returns></returns>
        public static bool IsSameAuthority(string url1, string url2)
        {
            try
            {
                return new Uri(url1).GetLeftPart(UriPartial.Authority) == new Uri(url2).GetLeftPart(UriPartial.Authority);
            }
            catch (Exception ex)
            {
                // A URL that cannot be parsed is treated as a different authority instead of
                // throwing.
                DebugUtil.IgnoreException(ex, "no valid: url1=" + url1 + " url2=" + url2);
                return false;
            }
        }

        /// <summary>
        /// Renders the specified connection URL.
        /// </summary>
        /// <param name="connectionUrl">The connection URL.</param>
        /// <param name="connectionType">The type of the connection.</param>
        /// <param name="optionalUser">The optional user.</param>
        /// <param name="optionalPwd">The optional PWD.</param>
        /// <param name="optionalAbapClient">The optional abap client.</param>
        /// <param name="optionalLanguage">The optional language.</param>
        /// <param name="canvasInAppWindow">if set to <c>true</c> [canvas in application window].</param>
        /// <param name="optionalCanvasUrl">The optional canvas URL.</param>
        /// <param name="isSapguiTransaction">if set to <c>true</c> [is sapgui transaction].</param>
        /// <param name="optionalRoleName">Name of the optional role.</param>
        /// <param name="optionalOriginId">The optional origin identifier.</param>
        /// <param name="optionalTestRoleName">The optional test role name (limited, not for a fully customizable role).</param>
        /// <param name="intent">The intent.</param>
        /// <returns></returns>
        public static string Render(
            string connectionUrl,
            ConnectionType connectionType,
            string optionalUser = null,
            string optionalPwd = null,
            string optionalAbapClient = null,
            string optionalLanguage = null,
            bool canvasInAppWindow = false,
            string optionalCanvasUrl = null,
            bool isSapguiTransaction = false,
            string optionalRoleName = null,
            string optionalOriginId = null,
            string optionalTestRoleName = null,
            string intent = "")
        {
            // null CL? -> null result
            if (!connectionUrl.IsSet()) return null;

            var sb = new StringBuilder();
            sb.Append(NEW_PROTOCOL);

            // basic auth credentials
            var haveOptions = false;
            var haveUser = optionalUser.IsSet();
            if (haveUser)
            {
                sb.Append(optionalUser).Append(":");
                haveOptions = true;
                // A user without a password still gets the colon, giving "U:".
                if (optionalPwd.IsSet())
                {
                    sb.Append(optionalPwd);
                }
            }
                
            // connection options
            if (null != connectionType)
            {
                haveOptions = true;
                // The ';' separates the credentials from the connection option only when
                // credentials were written.
                if (haveUser)
                {
                    sb.Append(";");
                }
                sb.Append("connection=");
                sb.Append(connectionType.NameAsInSapNwbcUrl);
            }
            // The '@' marks the end of the options, matching the separator that New_ParseUrl looks
            // for before "://".
            if (haveOptions) sb.Append("@");

            // ABAP canvas url
            string result;
            if (!optionalCanvasUrl.IsSet())
                sb.Append(connectionUrl);
            else
            {
                try
                {
                    // check optionalCanvasUrl to be potentially relative url
                    if (optionalCanvasUrl.StartsWith("/"))
                    {
                        var uri = new Uri(connectionUrl);
                        optionalCanvasUrl = uri.Scheme + "://" + uri.Host + ":" + uri.Port + optionalCanvasUrl;
                    }                    
                    var uriOptionalCanvasUrl = new Uri(optionalCanvasUrl);

                    var haveOptionalCanvasUrl = IsSameAuthority(optionalCanvasUrl, connectionUrl);
                    var haveRoleLink = optionalRoleName.IsSet() && optionalOriginId.IsSet();

                    // A canvas link is built only for the same server or for a role entry.
                    // Otherwise the plain canvas URL is returned below.
                    if (haveOptionalCanvasUrl || haveRoleLink)
                    {
                        if (connectionType == ConnectionType.Abap)
                        {
                            // Only scheme, authority and path of the connection URL are kept; its
                            // query is dropped before the canvas segment.
                            var server = new Uri(connectionUrl).GetLeftPart(UriPartial.Path);
                            sb.Append(server);
                            if (!server.EndsWith("/")) sb.Append("/");
                            sb.Append("~canvas;window=");
                            sb.Append(canvasInAppWindow ? "app" : "main");

                            if (optionalAbapClient.IsSet())
                            {
                                sb.Append(";client=" + optionalAbapClient);
                            }

                            if (haveRoleLink)
                            {
                                sb.Append("/roleEntry/");
                                sb.Append(optionalRoleName);
                                sb.Append(":");
                                sb.Append(optionalOriginId);
                            }
                            else
                            {
                                if (isSapguiTransaction)
                                {
                                    isSapguiTransaction = false;
                                    // parse Query for ~transaction URL parameter in order to know if the GUI intent URL is an SAPGUI Link
                                    string [] querys = uriOptionalCanvasUrl.Query.Split(new [] {'?','&'});
                                    foreach (String q in querys)
                                    {
                                        if (q.ToLowerInvariant().StartsWith("~transaction="))
                                        {
                                            isSapguiTransaction = true;
                                            // 13 is the length of "~transaction="; the value is
                                            // appended as it appears in the query, without
                                            // decoding.
                                            String value = q.Substring(13); // remove ~transaction=
                                            sb.Append("/transaction/" + value);
                                            break;
                                        }
                                    }
                                }

                                // When no ~transaction parameter is found, the canvas path and
                                // query are embedded after "/url" instead.
                                if (!isSapguiTransaction)
                                {
                                    sb.Append("/url");
                                    sb.Append(uriOptionalCanvasUrl.PathAndQuery);
                                }
                            }
                        }
                        else if (connectionType == ConnectionType.Fiori)
                        {
                            if (intent.IsSet())
                            {
                                // When there is an intent, any query on the connection URL is
                                // dropped, because the intent is appended later after '#'.
                                var url = connectionUrl.Contains("?")
                                              ? connectionUrl.Substring(0, connectionUrl.IndexOf("?", StringComparison.InvariantCulture))
                                              : connectionUrl;
                                sb.Append(url);
                            }
                            else 
                            {
                                // optionalCanvasUrl is not supported here, because it is already encoded in connectionUrl
                                // we may use it as fallback when connectionUrl is just host and path
                                if (optionalCanvasUrl.IsSet() && !optionalCanvasUrl.Equals(connectionUrl))
                                {
                                    // Without an intent, a canvas URL that differs from the
                                    // connection URL is returned as it is instead of a wrapped
                                    // link.
                                    return optionalCanvasUrl;
                                }
                                sb.Append(connectionUrl);
                            }
                        }
                        else
                        {
                            sb.Append(connectionUrl);
                        }
                    }
                    else
                    {
                        Log.Debug("Cannot render a direct startup URL if hosts are different: ", connectionUrl, " canvas=", optionalCanvasUrl);
                        return optionalCanvasUrl;
                    }
                }
                catch (Exception ex)
                {
                    // Any parse failure here falls back to returning the canvas URL unchanged.
                    Log.LogException(ex, "Failed to render canvas URL within direct startup URL");
                    return optionalCanvasUrl;
                }                
            }

            // the limited test role mode is not supported for endpoints with fully customizable role start (e.g. FLP in iframe)
            if (optionalTestRoleName.IsSet())
            {
                // The slash check uses the connection URL, not the text built so far.
                if (!connectionUrl.EndsWith("/")) sb.Append("/");
                sb.Append("~roletest/");
                sb.Append(optionalTestRoleName);
            }

            result = sb.ToString();
            // Client and language are merged into the query, with existing keys replaced. Empty
            // entries are skipped because they have no name.
            AppendQuery(ref result,
                        optionalAbapClient.IsSet() ? SAP_CLIENT_QUERY_ARG + "=" + optionalAbapClient : "",
                        optionalLanguage.IsSet() ? SAP_LANGUAGE_QUERY_ARG + "=" + optionalLanguage : "");

            if (intent.IsSet())
            {
                // The intent is added after the query, so AppendQuery never sees the fragment.
                result += "#" + intent;
            }

            return result;
        }

        /// <summary>
        /// Replaces or appends query parameters / flags into the url
        /// </summary>
        /// <param name="url">To extend query for</param>
        /// <param name="querys">Parameter list in form of Name=Value. Use parameter list without values to add flags like parameter names</param>
        public static void AppendQuery(ref string url, params string[] querys)
        {
            // A null or empty URL is left unchanged.
            if (!url.IsSet()) return;

            var map = new Dictionary<string, string>();
            var i = url.IndexOf('?');
            // A '?' at position 0 is not treated as a query start; the whole string is kept as the
            // base.
            if (i > 0)
            {
                var q = url.Substring(i + 1);
                var qs = q.Split('&');
                foreach (var qe in qs)
                {
                    // Only the text between the first and second '=' is used as the value, so
                    // "a=b=c" gives "b". A name without '=' is kept as a flag with no value.
                    var ss = qe.Split('=');
                    var qn = ss.Length > 0 ? ss[0] : null;
                    var qv = ss.Length > 1 ? ss[1] : null;
                    if (qn.IsSet())
                    {
                        map[qn] = qv;
                    }
                }
            }
            foreach (var qe in querys)
            {
                var ss = qe.Split('=');
                var qn = ss.Length > 0 ? ss[0] : null;
                var qv = ss.Length > 1 ? ss[1] : null;
                if (qn.IsSet())
                {
                    // Later entries override both existing parameters and earlier arguments. For
                    // example, "h/p?a=1" with "a=2" and "b" becomes "h/p?a=2&b".
                    map[qn] = qv;
                }
            }

            var sb = new StringBuilder();
            sb.Append(i > 0 ? url.Substring(0, i) : url);
            if (map.Count > 0)
            {
                sb.Append('?');
                // Output order follows dictionary enumeration, not the original query order.
                foreach (var k in map.Keys)
                {
                    sb.Append(k);
                    var v = map[k];
                    if (v.IsSet())
                    {
                        sb.Append("=");
                        sb.Append(v);
                    }
                    sb.Append("&");
                }
                // remove last &
                sb.Length -= 1;
            }
            url = sb.ToString();
        }        
        #endregion

        #region Private Methods

        /// <summary>
        /// Hides the value of a password query argument for logging.
        /// </summary>
        /// <param name="text">The text that may contain a password query argument.</param>
        /// <returns>The text with the password value replaced.</returns>
        private static string MaskPassword(string text)
        {
            if (!text.IsSet()) return text;
            var key = SAP_PASSWORD_QUERY_ARG + "=";
            // The match ignores case, and only the first occurrence is masked, up to the next '&'.
            // For example, "x?sap-password=abc&y=1" becomes "x?sap-password=***&y=1".
            var index = text.IndexOf(key, StringComparison.OrdinalIgnoreCase);
            if (index < 0) return text;
            var start = index + key.Length;
            var end = text.IndexOf('&', start);
            return text.Substring(0, start) + "***" + (end < 0 ? "" : text.Substring(end));
        }

        /// <summary>
        /// Hides the connection options and the password query argument of a link for logging.
        /// </summary>
        /// <param name="url">The link.</param>
        /// <returns>The link with the connection options replaced.</returns>
        private static string MaskConnectionOptions(string url)
        {
            if (!url.IsSet() || !url.StartsWith(NEW_PROTOCOL)) return MaskPassword(url);
            var wrapped = url.Substring(NEW_PROTOCOL.Length);
            var separator = wrapped.IndexOf("://");
            if (separator < 0) separator = wrapped.IndexOf(":/");
            var at = wrapped.IndexOf("@");
            if (at < 0 || at >= separator) return MaskPassword(url);
            return MaskPassword(NEW_PROTOCOL + "***" + wrapped.Substring(at));
        }

        /// <summary>
        /// Parses the URL.
        /// </summary>
        /// <param name="url">The URL.</param>
        private void New_ParseUrl(string url)
        {
            // The outer scheme is cut off, so everything below works on the wrapped link: optional
            // connection options, an '@', then an ordinary URL.
            var wrappedUrl = url.Substring(NEW_PROTOCOL.Length);

            var protocolSeparatorDoubleSlash = wrappedUrl.IndexOf("://");
            if (protocolSeparatorDoubleSlash < 0)
            {
                protocolSeparatorDoubleSlash = wrappedUrl.IndexOf(":/");
                if (protocolSeparatorDoubleSlash < 0)
                    throw new ArgumentException("Missing protocol separator :// in URL: " + url);
                wrappedUrl = wrappedUrl.Insert(protocolSeparatorDoubleSlash + 1, "/");
            }

            string wrappedUrlAfterOptions;
            var indexOfOptionsSeparatorAt = wrappedUrl.IndexOf("@");
            // An '@' counts as the options separator only when it comes before "://". An '@' later
            // in the inner URL stays part of that URL.
            if (indexOfOptionsSeparatorAt >= 0 && indexOfOptionsSeparatorAt < protocolSeparatorDoubleSlash)
            {
                // undocumented feature, 7.40 only: further connection options encoded at _beginning_ of URL
                // conditions: @ appears somewhere _before_ protocol separator //
                var connectionOptions = wrappedUrl.Substring(0, indexOfOptionsSeparatorAt); // everything before separator @
                // Options are parsed before the wrapped URL. Query arguments parsed afterwards can
                // therefore overwrite the client, user, password and language taken from the
                // options.
                New_ParseConnectionOptions(connectionOptions);
                wrappedUrlAfterOptions = wrappedUrl.Substring(indexOfOptionsSeparatorAt + 1);
            }
            else
            {
                wrappedUrlAfterOptions = wrappedUrl;
            }

            New_ParseWrappedUrl(wrappedUrlAfterOptions);
        }

        /// <summary>
        /// Parses the wrapped URL.
        /// </summary>
        /// <param name="wrappedUrl">The wrapped URL without options part.</param>
        private void New_ParseWrappedUrl(string wrappedUrl)
        {
            using (new Footprint())
            {
                // find canvas hint and split there
                const string canvasDelimiter = "/~canvas";
                // The canvas marker is matched without regard to case, so "/~CANVAS" also splits
                // the link.
                var indexOfCanvasDelimiter = wrappedUrl.ToLowerInvariant().IndexOf(canvasDelimiter);
                if (indexOfCanvasDelimiter < 0)
                {
                    // Without a canvas marker the whole wrapped URL, query and fragment included,
                    // becomes the login URL. Only the parsed fields are taken from the query.
                    LoginUrl = wrappedUrl;
                    ParseIntent(ref wrappedUrl); 
                    ParseQueryArgs(wrappedUrl);
                    return;
                }

                // the main url without canvas options
                var loginUrl = wrappedUrl.Substring(0, indexOfCanvasDelimiter);
                // The field is set directly here because the final login URL is assigned at the
                // end, once the query parameters are known.
                this._loginUrl = loginUrl; // set this field here, not the public property LoginUrl

                // find canvas options
                var startIndexOfCanvasOptions = indexOfCanvasDelimiter + canvasDelimiter.Length;
                // The canvas options run up to the next '/', and a navigation path must follow.
                // For example, "/~canvas;window=app/transaction/SU01" gives the options
                // ";window=app" and the path "/transaction/SU01".
                var endIndexOfCanvasOptions = wrappedUrl.IndexOf("/", startIndexOfCanvasOptions);
                if (endIndexOfCanvasOptions < 0)
                    throw new ArgumentException("Canvas delimiter must be followed by canvas path: " + wrappedUrl);
                var canvasOptionString = wrappedUrl.Substring(startIndexOfCanvasOptions, endIndexOfCanvasOptions - startIndexOfCanvasOptions);

                // parse canvas options
                New_ParseCanvasOptions(canvasOptionString);

                // the path
                var relativeNavigatePath = wrappedUrl.Substring(endIndexOfCanvasOptions);
                // The relative path still carries any query and fragment; only the transaction
                // branch below strips a query.
                RelativeNavigatePath = relativeNavigatePath;

                // parse relative path
                New_ParseRelativeNavigationPath(RelativeNavigatePath);

                // parse intent & arguments after canvasoption parsing because of ~transaction parameter
                ParseIntent(ref wrappedUrl);
                ParseQueryArgs(wrappedUrl);

                // URLParams renders as "?k=v&..." or as an empty string. The login URL is
                // therefore the part before the canvas marker plus the merged query, including any
                // sap-user and sap-password values.
                LoginUrl = loginUrl + URLParams;
            }
        }

        private void ParseIntent(ref string wrappedUrl)
        {
            // The intent keeps its leading '#'. "host/p?a=1#Obj-show" gives the intent "#Obj-show"
            // and leaves "host/p?a=1" for query parsing.
            if (wrappedUrl.Contains("#"))
            {                
                var intentIndex = wrappedUrl.IndexOf("#", StringComparison.InvariantCulture);
                Intent = wrappedUrl.Substring(intentIndex);
                wrappedUrl = wrappedUrl.Substring(0, intentIndex);
            }
        }

        private void ParseQueryArgs(string url)
        {
            // Entries are added to whatever the options already put into URLParams, and a key seen
            // again overwrites the earlier value.
            URLParams.ParseUrlQuery(url);
            foreach (var queryArg in URLParams)
            {
                // The fields are written directly, bypassing the setters. A user from the query is
                // not upper-cased and is not written back into URLParams.
                var key = queryArg.Key;
                switch (key)
                {
                    case SAP_CLIENT_QUERY_ARG:
                        _abapClient = queryArg.Value;
                        break;
                    case SAP_USER_QUERY_ARG:
                        _user = queryArg.Value;
                        break;
                    case SAP_PASSWORD_QUERY_ARG:
                        _password = queryArg.Value.AsSecureString();
                        break;
                    case SAP_LANGUAGE_QUERY_ARG:
                        _language = queryArg.Value;
                        break;
                }
            }
        }

        /// <summary>
        /// Parses the relative navigation path.
        /// </summary>
        /// <param name="relativeNavigatePath">The relative navigate path.</param>
        private void New_ParseRelativeNavigationPath(string relativeNavigatePath)
        {
            // Empty segments are dropped, so leading, trailing or double slashes do not count.
            // "/transaction/SU01" gives the target type "transaction" and the server relative path
            // "SU01".
            var sParts = relativeNavigatePath.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
            // Fewer than two segments means there is no target type with a subpath, so the link is
            // rejected.
            if (sParts.Length < 2)
            {
                throw new ArgumentException("Path must contain target type and subpath:" + relativeNavigatePath);
            }
            var targetType = sParts[0].ToLower();            
            ServerRelativePath = string.Join("/", sParts, 1, sParts.Length - 1);

            // The client type may follow "wda" in the first segment, as in "wda;client_type=html".
            // Without that suffix the client type keeps its current value, and any other suffix
            // text is ignored.
            if (targetType.StartsWith("wda"))
            {
                TargetType = TargetType.WDA;
                var clientType = targetType.Substring("wda".Length);
                const string optionalPrefix = ";client_type=";
                if (clientType.StartsWith(optionalPrefix))
                {
                    var clientTypeValue = clientType.Substring(optionalPrefix.Length);
                    // Only "auto" and "html" are accepted; anything else makes the whole link
                    // invalid.
                    if (clientTypeValue == "auto")
                    {
                        WdaClientType = WdaClientType.Auto;
                    }
                    else if (clientTypeValue == "html")
                    {
                        WdaClientType = WdaClientType.Html;
                    }
                    else
                    {
                        throw new ArgumentException("Unknown client type specified:" + clientTypeValue);
                    }
                }
                NeedsResolution = true;
            }
            else if (targetType == "transaction")
            {
                TargetType = TargetType.Transaction;
                R3Transaction = sParts[1];
                // remove possible parameters
                if (sParts.Length <= 2)
                {
                    var qmi = R3Transaction.IndexOf('?');
                    if (qmi >= 0)
                    {
                        R3Transaction = R3Transaction.Substring(0, qmi);
                    }
                }
                NeedsResolution = true;
            }
            else if (targetType == "url")
            {
                // A URL target resolves locally, so NeedsResolution is left as it was.
                TargetType = TargetType.URL;
            }
            else if (targetType == "roleentry")
            {
                TargetType = TargetType.RoleEntry;
                NeedsResolution = true;
            }
            else if (targetType == "obn")
            {
                TargetType = TargetType.OBN;
                NeedsResolution = true;
            }
            else if (targetType == "applicationalias")
            {
                TargetType = TargetType.ApplicationAlias;
                NeedsResolution = true;
            }
            else
            {
                throw new ArgumentException("Unknown target type specified: " + targetType);
            }
        }

        /// <summary>
        /// Parses the canvas options.
        /// </summary>
        /// <param name="canvasOptionString">The canvas option string.</param>
        private void New_ParseCanvasOptions(string canvasOptionString)
        {
            // Options are separated by ';'. Empty entries from a leading or doubled ';' are
            // skipped.
            var options = canvasOptionString.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (var option in options)
            {
                // Matching is done on the lower-cased option, so the client value is stored
                // lower-cased too.
                var optionKey = option.ToLowerInvariant();
                if (optionKey.StartsWith("window="))
                {
                    var windowMode = optionKey.Substring("window=".Length);
                    switch (windowMode)
                    {
                        // Embedded, portal and main all mean no separate application window; only
                        // "app" opens one.
                        case "embedded":
                        case "portal":
                        case "main":
                            OpenAppWindow = false;
                            break;
                        case "app":
                            OpenAppWindow = true;
                            break;
                        default:
                            throw new ArgumentException("Unknown window mode specified: " + option);
                    }
                }
                else if (optionKey.StartsWith("client="))
                {
                    var client = optionKey.Substring("client=".Length);
                    AbapClient = client;
                }
                else
                {
                    // Any unrecognized canvas option makes the whole link invalid rather than
                    // being ignored.
                    throw new ArgumentException("Unknown canvas option: " + option);
                }
            }
        }

        /// <summary>
        /// Parses the connection options.
        /// </summary>
        /// <param name="connectionOptions">The connection options.</param>
        private void New_ParseConnectionOptions(string connectionOptions)
        {
            var options = connectionOptions.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (var option in options)
            {
                // Keys and the values of the named options are taken from the lower-cased text.
                // Hosts, the SSO parameter and the GUI service host arrive lower-cased. Proxy
                // credentials and the user:password fallback below read the original casing.
                var optionLow = option.ToLowerInvariant();
                if (optionLow.StartsWith("connection="))
                {
                    var connection = optionLow.Substring("connection=".Length);
                    switch (connection)
                    {
                        case "r3":
                        case "abap":
                            ConnectionType = ConnectionType.Abap;
                            break;
                        case "abap_without_login":
                            ConnectionType = ConnectionType.Abap_Without_Login;
                            break;
                        case "portal_without_login":
                            ConnectionType = ConnectionType.Portal_Without_Login;
                            break;
                        case "portal":
                            ConnectionType = ConnectionType.Portal;
                            break;
                        case "fiori":
                            ConnectionType = ConnectionType.Fiori;
                            break;
                        default:
                            throw new ArgumentException("Unknown connection type: " + option);
                    }
                }
                else if (optionLow.StartsWith("ssoparameter="))
                {
                    var ssoparameter = optionLow.Substring("ssoparameter=".Length);
                    // Only the text before the first ':' is kept, and it is URL-decoded after
                    // lower-casing.
                    var index = ssoparameter.IndexOf(":");
                    if (index < 0)
                    {
                        index = ssoparameter.Length;
                    }
                    var ssoparameterEscaped = ssoparameter.Substring(0, index);
                    SsoParameter = ssoparameterEscaped.UrlDecode();
                }
                else if (optionLow.StartsWith("proxy-authentication="))
                {
                    var proxyauth = option.Substring("proxy-authentication=".Length);
                    var index = proxyauth.IndexOf(":");
                    if (index < 0)
                    {
                        index = proxyauth.Length;
                    }
                    var proxyuser = proxyauth.Substring(0, index);
                    ProxyUser = proxyuser;
                    // The index equals the length when there was no colon, so this holds only when
                    // a colon was found. "proxy-authentication=u:" still sets an empty password.
                    if (index <= proxyauth.Length - 1)
                    {
                        ProxyPassword = proxyauth.Substring(index + 1).AsSecureString();
                    }
                }
                else if (optionLow.StartsWith("proxy="))
                {
                    // For example, "proxy=host:8080" gives the server "host" and the port "8080".
                    // Without a colon only the server is set.
                    var proxyauth = optionLow.Substring("proxy=".Length);
                    var index = proxyauth.IndexOf(":");
                    if (index < 0)
                    {
                        index = proxyauth.Length;
                    }
                    var server = proxyauth.Substring(0, index);
                    ProxyServer = server;
                    if (index <= proxyauth.Length - 1)
                    {
                        var port = proxyauth.Substring(index + 1);
                        ProxyPort = port;
                    }
                }
                else if (optionLow.StartsWith("proxy-secure="))
                {
                    var proxyauth = optionLow.Substring("proxy-secure=".Length);
                    var index = proxyauth.IndexOf(":");
                    if (index < 0)
                    {
                        index = proxyauth.Length;
                    }
                    var server = proxyauth.Substring(0, index);
                    ProxySecureServer = server;
                    if (index <= proxyauth.Length - 1)
                    {
                        var port = proxyauth.Substring(index + 1);
                        ProxySecurePort = port;
                    }
                }
                else if (optionLow.StartsWith("oss=true"))
                {
                    IsOssConnection = true;
                }
                else if (optionLow.StartsWith("guiservicehost="))
                {
                    _guiservicehost = optionLow.Substring("guiservicehost=".Length);
                }
                else
                {
                    // An option matching no known key is either a reentrance ticket (no colon) or
                    // user:password split at the first colon.
                    var index = option.IndexOf(":");
                    if (index < 0)
                    {
                        ReentranceTicket = option;
                    }
                    else
                    {
                        var user = option.Substring(0, index);
                        // The User setter upper-cases the name when the connection type is Abap at
                        // this moment, and copies it into URLParams.
                        User = user;
                        if (index <= option.Length - 1)
                        {
                            // The password keeps everything after the first colon, further colons
                            // included.
                            Password = option.Substring(index + 1).AsSecureString();
                        }                        
                    }
                }                
            }
        }

        #endregion

        #region Fields added for the Testmanager
        /// <summary>
        /// The language
        /// </summary>
        private string _language;
        /// <summary>
        /// The guiservicehost
        /// </summary>
        private string _guiservicehost;
        /// <summary>
        /// The is oss connection
        /// </summary>
        private bool _isOssConnection;

        #endregion
        #region

        /// <summary>
        /// Authority, User, Password, and List of Query parameters from URL
        /// </summary>
        public class UrlQuery : Dictionary<string, string>
        {
            /// <summary>
            /// Initializes a new instance of the <see cref="UrlQuery"/> class.
            /// </summary>
            internal UrlQuery()
            {
            }

            /// <summary>
            /// parser to initialize the class
            /// </summary>
            /// <param name="url">containing query</param>
            internal void ParseUrlQuery(string url)
            {
                // Text without '?' adds nothing, and existing entries are kept.
                if (!url.IsSet()) return;
                var i = url.IndexOf('?');
                if (i < 0) return;
                var q = url.Substring(i + 1);
                var qs = q.Split('&');
                foreach (var qe in qs)
                {
                    var ss = qe.Split('=');
                    var qn = ss.Length > 0 ? ss[0] : null;
                    var qv = ss.Length > 1 ? ss[1] : null;
                    if (qn.IsSet())
                    {
                        // A repeated key keeps the last value, and a name without '=' is stored
                        // with a null value.
                        this[qn] = qv;
                    }
                }
            }

            /// <summary>
            /// Returns a <see cref="System.String"/> that represents this instance as Query.
            /// </summary>
            /// <returns>
            /// A <see cref="System.String"/> that represents this instance as Query.
            /// </returns>
            public override string ToString()
            {
                var sb = new StringBuilder();
                // An empty dictionary renders as an empty string, so appending it to a URL adds
                // nothing.
                if (Count > 0)
                {
                    sb.Append('?');
                    foreach (var k in Keys)
                    {
                        sb.Append(k);
                        var v = this[k];
                        // Entries with a null or empty value are written as bare names, without
                        // '='.
                        if (v.IsSet())
                        {
                            sb.Append("=");
                            sb.Append(v);
                        }
                        sb.Append("&");
                    }
                    // remove last &
                    sb.Length -= 1;
                }
                return sb.ToString();
            }
        }
        #endregion
    }
}
