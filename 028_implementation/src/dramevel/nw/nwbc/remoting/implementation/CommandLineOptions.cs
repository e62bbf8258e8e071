namespace dramevel.nw.nwbc.remoting.implementation
{
	using dramevel.nw.nwbc.util;
	using dramevel.nw.nwbc.util.trace;
	using System;
	using System.Security;

	public class CommandLineOptions
	{
		private const string USER_ARG = "/user=";
		private const string PASSWORD_ARG = "/password=";
		private const string URL_ARG = "/url=";
		private const string CLIENT_ARG = "/client=";
		private const string LANGUAGE_ARG = "/language=";
		private const string TYPE_ARG = "/type=";
		private const string TRACE_ARG = "/trace=";
		private const string AUTOMATION_ARG = "/automation=";
		private const string TEST_ARG = "/unittest";
		private const string CONNECTIONNAME_ARG = "/connectionname=";
		private const string CONNECTIONID_ARG = "/connectionid=";
		private const string SNC_SSO_MODE = "/sncssomode=";
		private const string SAPSHORTCUT_ARG = "/shortcut=";
		internal const string SYSTEMSELECTOR_OPTION = "/restartsystemselector";
		private const string BROWSERCONTROL_ARG = "/browsercontrol=";
		private const string OUTOFPROCESS_ARG = "/outofprocess=";
		private const string SAPNWBC_ARG = "sap-nwbc://";
		internal const string ATTACH_OPTION = "/attach";
		private string _user;
		private SecureString _password;
		private string _url;
		private string _client;
		private string _language;
		private string _type;
		private string _trace;
		private string _automation;
		private bool _attachDebuggerRequested;
		private bool _test;
		private string _connectionName;
		private string _connectionID;
		private string _sapshortcut;
		private string _sncssoMode;
		private string _ssoParameter;
		private bool _restartSystemSelector;
		private string _browserControl;
		private bool _outOfProcess;
		internal const string OPEN_APP = "nwbc_openapp";
		private SapNwbcUrl _sapNwbcUrl = new SapNwbcUrl();
		/// <summary>
		/// Built during type initialization, so the command line is parsed on first access to any
		/// static member; the _sapNwbcUrl field initializer runs before the constructor body, so
		/// Init can replace that default.
		/// </summary>
		internal static readonly CommandLineOptions INSTANCE = new CommandLineOptions();

		private CommandLineOptions()
		{
			string[] commandLineArgs = Environment.GetCommandLineArgs();
			using (new Footprint(new object[] { null, "args=", MaskPasswords(commandLineArgs) }))
			{
				this.Init(commandLineArgs);
			}
		}

		/// <summary>
		/// Builds a separate copy used only for the trace. An element such as "/password=abc"
		/// becomes "/password=***", and an element starting with SapNwbcUrl.NEW_PROTOCOL keeps only
		/// that prefix plus "***". Null input returns null, and null elements pass through
		/// unchanged.
		/// </summary>
		private static string[] MaskPasswords(string[] args)
		{
			if (args == null)
			{
				return null;
			}
			string[] masked = new string[args.Length];
			for (int i = 0; i < args.Length; i++)
			{
				string arg = args[i];
				masked[i] = (arg != null && arg.ToLowerInvariant().StartsWith("/password=")) ? "/password=***" : arg;
				if (arg != null && arg.ToLowerInvariant().StartsWith(SapNwbcUrl.NEW_PROTOCOL))
				{
					masked[i] = SapNwbcUrl.NEW_PROTOCOL + "***";
				}
			}
			return masked;
		}

		/// <summary>
		/// Every prefix is tried on every argument, so a repeated option is overwritten by its last
		/// occurrence. An exception while handling one argument is logged, and parsing continues
		/// with the next.
		/// </summary>
		internal void Init(string[] args)
		{
			foreach (string str in args)
			{
				try
				{
					// Matching ignores case, but values keep their original case because they are
					// cut from str, not lowerCaseArg.
					string lowerCaseArg = str.ToLowerInvariant();
					if (lowerCaseArg.StartsWith("sap-nwbc://"))
					{
						this._sapNwbcUrl = new SapNwbcUrl(str);
					}
					ParseArgument(str, "/user=", ref this._user);
					ParseArgument(str, "/password=", ref this._password);
					ParseArgument(str, "/url=", ref this._url);
					ParseArgument(str, "/client=", ref this._client);
					ParseArgument(str, "/language=", ref this._language);
					ParseArgument(str, "/type=", ref this._type);
					ParseArgument(str, "/trace=", ref this._trace);
					ParseArgument(str, "/automation=", ref this._automation);
					ParseArgument(str, "/browsercontrol=", ref this._browserControl);
					ParseArgument(str, "/outofprocess=", ref this._outOfProcess);
					// The connection name is passed through ConvertUtils.UrlDecode only when the
					// prefix matched and the value passes IsSet.
					if (ParseArgument(str, "/connectionname=", ref this._connectionName) && this._connectionName.IsSet())
					{
						this._connectionName = ConvertUtils.UrlDecode(this._connectionName);
					}
					ParseArgument(str, "/connectionid=", ref this._connectionID);
					// A /shortcut= argument consumes the rest of the command line. ParseShortcut
					// appends every later argument to the value, and the break then ends Init.
					// None of those later arguments is parsed as an option, and the sncssomode and
					// flag checks below are skipped for this argument.
					if (ParseArgument(str, "/shortcut=", ref this._sapshortcut) && (this._sapshortcut.IsSet() && this.ParseShortcut(args, str, "/shortcut=", ref this._sapshortcut)))
					{
						break;
					}
					ParseArgument(str, "/sncssomode=", ref this._sncssoMode);
					if (lowerCaseArg == "/restartsystemselector")
					{
						this._restartSystemSelector = true;
					}
					if (lowerCaseArg == "/attach")
					{
						this._attachDebuggerRequested = true;
					}
					if (lowerCaseArg == "/unittest")
					{
						this._test = true;
					}
				}
				catch (Exception exception)
				{
					Log.LogException(exception, "Failed to parse command-line argument: " + str);
				}
			}
		}

		/// <summary>
		/// Finds the element equal to arg, takes the text after the prefix, then appends each
		/// following element after one space. For example "/shortcut=-system=X" followed by
		/// "-client=1" yields "-system=X -client=1". flag is set after the append test, so the
		/// shortcut element itself is not appended again. Returns false only when no element equals
		/// arg.
		/// </summary>
		private bool ParseShortcut(string[] args, string arg, string sapshortcutArg, ref string sapshortcut)
		{
			bool flag = false;
			foreach (string str in args)
			{
				if (flag)
				{
					sapshortcut = sapshortcut + " " + str;
				}
				if ((str == arg) && str.ToLowerInvariant().StartsWith(sapshortcutArg))
				{
					sapshortcut = arg.Substring(sapshortcutArg.Length);
					flag = true;
				}
			}
			return flag;
		}

		/// <summary>
		/// Case-insensitive prefix match: "/USER=Bob" matches "/user=" and yields "Bob", keeping
		/// the value's case. The value is written to the verbose log, whereas the SecureString
		/// overload logs "***" in its place.
		/// </summary>
		private static bool ParseArgument(string arg, string identifier, ref string value)
		{
			if (arg.ToLowerInvariant().StartsWith(identifier))
			{
				value = arg.Substring(identifier.Length);
				object[] textAndVals = new object[] { "CommandLine: arg = " + arg + "; identifier = " + identifier + "; value = " + value };
				Log.Verbose(textAndVals);
				return true;
			}
			return false;
		}

		private static bool ParseArgument(string arg, string identifier, ref SecureString value)
		{
			if (arg.ToLowerInvariant().StartsWith(identifier))
			{
				value = arg.Substring(identifier.Length).AsSecureString();
				object[] textAndVals = new object[] { "CommandLine: arg = " + identifier + "***; identifier = " + identifier + "; value = ***" };
				Log.Verbose(textAndVals);
				return true;
			}
			return false;
		}

		/// <summary>
		/// Only the text "true", in any case, sets the flag. "/outofprocess=yes" or an empty value
		/// stores false rather than keeping the previous value.
		/// </summary>
		private static bool ParseArgument(string arg, string identifier, ref bool value)
		{
			if (arg.ToLowerInvariant().StartsWith(identifier))
			{
				value = arg.Substring(identifier.Length).ToLowerInvariant().Equals(true.ToString().ToLowerInvariant());
				object[] textAndVals = new object[] { "CommandLine: arg = " + arg + "; identifier = " + identifier + "; value = " + value.ToString() };
				Log.Verbose(textAndVals);
				return true;
			}
			return false;
		}

		public static bool IsAttachDebuggerRequested =>
			INSTANCE._attachDebuggerRequested;

		public static bool IsSystemSelectorRestartRequested =>
			INSTANCE._restartSystemSelector;

		public static bool IsUnitTest =>
			INSTANCE._test;

		public static string BrowserControl =>
			INSTANCE._browserControl;

		public static bool OutOfProcess =>
			INSTANCE._outOfProcess;

		public static string Automation =>
			INSTANCE._automation;

		/// <summary>
		/// An explicit /user= wins; without one, the user carried in the sap-nwbc argument is
		/// returned.
		/// </summary>
		internal static string User
		{
			get
			{
				string str = INSTANCE._user;
				if (str == null)
				{
					str = INSTANCE._sapNwbcUrl.User;
				}
				return str;
			}
		}

		internal static string SsoParameter =>
			INSTANCE._ssoParameter ?? INSTANCE._sapNwbcUrl.SsoParameter;

		internal static SecureString Password =>
			INSTANCE._password ?? INSTANCE._sapNwbcUrl.Password;

		/// <summary>
		/// Without /url=, the login URL from the sap-nwbc argument is used only when
		/// LoginUrlIsMaybeNavigationUrl is true, and it gets the OPEN_APP marker as an extra query
		/// flag. For example "host/app" becomes "host/app?nwbc_openapp", while "host/app?x=1"
		/// becomes "host/app?x=1&amp;nwbc_openapp".
		/// </summary>
		internal static string Url
		{
			get
			{
				string str = INSTANCE._url;
				if ((str == null) && INSTANCE._sapNwbcUrl.LoginUrlIsMaybeNavigationUrl)
				{
					str = INSTANCE._sapNwbcUrl.LoginUrl;
					if (str.IsSet())
					{
						str = str + (str.Contains("?") ? "&nwbc_openapp" : "?nwbc_openapp");
					}
				}
				return str;
			}
		}

		/// <summary>
		/// The /type= values "r3" or "abap" map to Abap, and "portal" or "portal_suite" map to
		/// Portal, in any case. A missing or other value, such as "fiori", falls back to the
		/// connection type of the sap-nwbc argument.
		/// </summary>
		internal static ConnectionType ConfigConnectionType
		{
			get
			{
				string type = INSTANCE._type;
				if (type != null)
				{
					string lowerCaseType = type.ToLowerInvariant();
					if ((lowerCaseType == "r3") || (lowerCaseType == "abap"))
					{
						return ConnectionType.Abap;
					}
					if ((lowerCaseType == "portal") || (lowerCaseType == "portal_suite"))
					{
						return ConnectionType.Portal;
					}
				}
				return INSTANCE._sapNwbcUrl.ConnectionType;
			}
		}

		internal static string Client =>
			INSTANCE._client;

		internal static string Language =>
			INSTANCE._language;

		internal static string Type =>
			INSTANCE._type;

		internal static string Trace =>
			INSTANCE._trace;

		internal static string ConnectionName =>
			INSTANCE._connectionName;

		internal static string ConnectionID =>
			INSTANCE._connectionID;

		internal static string SncSsoMode =>
			INSTANCE._sncssoMode;

		/// <summary>
		/// True when /sncssomode= asks for a logon without single sign-on (SncNoSso, any case).
		/// </summary>
		public static bool IgnoreSSO =>
			string.Equals(INSTANCE._sncssoMode, "SncNoSso", StringComparison.OrdinalIgnoreCase);

		internal static string SapShortcut =>
			INSTANCE._sapshortcut;

		internal static bool RestartSystemSelector =>
			INSTANCE._restartSystemSelector;

		/// <summary>
		/// Returns null rather than the held object when its CompleteUrl does not pass IsSet, so
		/// callers can detect a sap-nwbc argument with a null check. The setter replaces the
		/// fallback used by User, Password, SsoParameter, Url and ConfigConnectionType.
		/// </summary>
		public static SapNwbcUrl SapNwbcUrl
		{
			get
			{
				SapNwbcUrl sapNwbcUrl = INSTANCE._sapNwbcUrl;
				bool flag = sapNwbcUrl.CompleteUrl.IsSet();
				return ((!flag) ? ((SapNwbcUrl) null) : sapNwbcUrl);
			}
			set
			{
				INSTANCE._sapNwbcUrl = value;
			}
		}
	}
}
