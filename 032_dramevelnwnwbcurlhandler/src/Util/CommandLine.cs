/*
 * A singleton that parses the process arguments into either a sap-nwbc URL or a shortcut file
 * path. The constructor reads the environment's arguments, logs them with URL arguments masked,
 * and runs Init. The static properties expose the results and return null when nothing was found,
 * and the entry point chooses its handler from that.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.remoting.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.urlhandler.Util
{
    /// <summary>
    /// This class is used to read the commandline-arguments passed when starting NWBCUrlHandler
    /// </summary>
    public class CommandLine
    {
        #region Constants

        /// <summary>
        /// Argument to identify SAP-Shortcut-file argument
        /// </summary>
        internal const string SAPSHORTCUT_ARG = "/shortcut=";

        /// <summary>
        /// Argument to identify External Startup by URL argument
        /// </summary>
        private const string SAPNWBC_ARG = "sap-nwbc://";

        /// <summary>
        /// Argument to identify Attach argument
        /// </summary>
        internal const string ATTACH_OPTION = "/attach";
        #endregion

        private string _shortcutPath;
        /// <summary>
        /// Both start as default instances, so the getters never dereference null; whether a value
        /// counts as set is decided by CompleteUrl and _shortcutPath.
        /// </summary>
        private SapNwbcUrl _sapNwbcUrl = new SapNwbcUrl();
        private SapShortcut _sapShortcut = new SapShortcut();
        internal static readonly CommandLine INSTANCE = new CommandLine();

        // hide constructor: Singleton pattern
        private CommandLine()
        {
            String[] args = Environment.GetCommandLineArgs();
            using (new Footprint(null, "args=", args.Select(arg => arg != null && arg.ToLower().StartsWith(SAPNWBC_ARG) ? SAPNWBC_ARG + "***" : arg).ToArray()))
            {
                Init(args);
            }
        }

        internal void Init(string[] args)
        {
            foreach (var arg in args)
            {
                try
                {
                    string lowerCaseArg = arg.ToLower();
                    // The prefix match ignores case, but the original argument is stored. A later
                    // URL argument replaces an earlier one.
                    if (lowerCaseArg.StartsWith(SAPNWBC_ARG))
                    { // external startup by url found
                        _sapNwbcUrl = new SapNwbcUrl(arg);
                    }
            
                    // ParseArgument takes the text after "/shortcut=", which must be set, and
                    // ParseShortcut then rebuilds the full path. The break stops the loop at the
                    // first shortcut, so arguments after it are not checked for a URL.
                    if (ParseArgument(arg, SAPSHORTCUT_ARG, ref _shortcutPath)
                        && _shortcutPath.IsSet()
                        && ParseShortcut(args, arg, SAPSHORTCUT_ARG, ref _shortcutPath))
                    {
                        _sapShortcut = new SapShortcut(_shortcutPath);
                        break;
                    }
                }
                catch (Exception ex)
                {
                    // An argument that throws, such as a null one, is logged and skipped, and
                    // parsing goes on with the next argument.
                    Log.LogException(ex, "Failed to parse command-line argument: " + arg);
                }
            }
        }

        /// <summary>
        /// Rebuilds a path that was split at spaces by joining every argument after the match with
        /// single spaces; for example, "/shortcut=C:\My" followed by "Files\a.sap" gives "C:\My
        /// Files\a.sap". All later arguments are appended, whatever they are.
        /// </summary>
        private static bool ParseShortcut(IEnumerable<string> args, string arg, string sapshortcutArg, ref string sapshortcut)
        {
            var found = false;
            foreach (var element in args)
            {
                if (found)
                {
                    sapshortcut = sapshortcut + " " + element;
                }
                if (element == arg && element.ToLower().StartsWith(sapshortcutArg))
                {
                    sapshortcut = arg.Substring(sapshortcutArg.Length);
                    found = true;
                }
            }
            return found;
        }

        private static bool ParseArgument(string arg, string identifier, ref string value)
        {
            if (arg.ToLower().StartsWith(identifier))
            {
                /*
                 This is most probably a sapshortcut
                */
                value = arg.Substring(identifier.Length);
                Log.Verbose("CommandLine: arg = " + arg + "; identifier = " + identifier + "; value = " + value);
                return true;
            }
            return false;
        }

        internal static SapShortcut SapShortcut
        {
            get
            {
                // Null when no shortcut path was parsed.
                if (!INSTANCE._shortcutPath.IsSet()) return null;
                return INSTANCE._sapShortcut;
            }
        }

        public static SapNwbcUrl SapNwbcUrl
        {
            get
            {
                SapNwbcUrl result = INSTANCE._sapNwbcUrl;
                // Returns null unless the stored URL's CompleteUrl counts as set, so the default
                // instance reads as "no URL".
                bool isSet = result.CompleteUrl.IsSet();
                if (!isSet) return null;
                return result;
            }
            set { INSTANCE._sapNwbcUrl = value; }
        }
    }
}
