using System;
using System.Collections.Generic;
using System.Security;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.remoting.implementation
{
    /// <summary>
    /// This class models a SAP shortcut file (.sap/.ses)
    /// </summary>
    public class SapShortcut
    {
        /// <summary>
        /// Outer key is the section name, inner key is the entry name. Both use default ordinal
        /// comparison, so lookups are case-sensitive and must match the file's spelling exactly.
        /// </summary>
        internal readonly Dictionary<string, Dictionary<string, string>> _shortcutData;
        private const string SYSTEM = "System";
        private const string USER = "User";
        private const string FUNCTION = "Function";
        private const string CONFIGURATION = "Configuration";
        private const string OPTIONS = "Options";

        public SapShortcut()
        {
            // Leaves the data empty, so every property returns null until data is added through
            // the internal field.
            _shortcutData = new Dictionary<string, Dictionary<string, string>>();
        }

        /// <summary>
        /// Constructs an object from a shortcut file.
        /// </summary>
        /// <param name="shortcut">shortcut file</param>
        public SapShortcut(string shortcut)
        {
            Path = shortcut;
            _shortcutData = new Dictionary<string, Dictionary<string, string>>();
            // Parse failures are logged and swallowed, so a missing or broken file yields an
            // object whose properties return null rather than throwing.
            ParseShortcut(shortcut);
        }

        #region Properties

        /// <summary>
        /// Full Path
        /// </summary>
        public string Path { get; set; }

        /// <summary>
        /// System Id: [System] Name
        /// </summary>
        public string SystemId
        {
            get { return GetValue(SYSTEM, "Name"); }
        }

        /// <summary>
        /// Url: [System] Url
        /// </summary>
        public string Url
        {
            get { return GetValue(SYSTEM, "Url"); }
        }

        /// <summary>
        /// Description: [System] Description
        /// </summary>
        public string Description
        {
            get { return GetValue(SYSTEM, "Description"); }
        }

        /// <summary>
        /// Client: [System] Client
        /// </summary>
        public string Client
        {
            get { return GetValue(SYSTEM, "Client"); }
        }

        /// <summary>
        /// GuiParm: [System] GuiParm
        /// </summary>
        public string GuiParm
        {
            get { return GetValue(SYSTEM, "GuiParm"); }
        }

        /// <summary>
        /// User: [User] Name
        /// </summary>
        public string User
        {
            get { return GetValue(USER, "Name"); }
        }

        /// <summary>
        /// Password: [User] Password
        /// </summary>
        public SecureString Password
        {
            get
            {
                var password = GetValue(USER, "Password");
                // A missing entry gives null here, so whatever AsSecureString does with null
                // decides what callers receive.
                return password.AsSecureString();
            }
        }

        /// <summary>
        /// Logon Ticket: [User] at
        /// </summary>
        public string LogonTicket
        {
            get { return GetValue(USER, "at"); }
        }

        /// <summary>
        /// Language: [User] Language
        /// </summary>
        public string Language
        {
            get { return GetValue(USER, "Language"); }
        }

        /// <summary>
        /// Title: [Function] Title
        /// </summary>
        public string Title
        {
            get { return GetValue(FUNCTION, "Title"); }
        }

        /// <summary>
        /// Workplace: [Configuration] Workplace
        /// </summary>
        public string Workplace
        {
            get { return GetValue(CONFIGURATION, "Workplace"); }
        }

        /// <summary>
        /// Command: [Function] Command such as a transaction (/N...) or an OBN (OBJECT/...)
        /// </summary>
        public string Command
        {
            get { return GetValue(FUNCTION, "Command"); }
        }

        /// <summary>
        /// Reuse Setting
        /// </summary>
        public string Reuse
        {
            get { return GetValue(OPTIONS, "Reuse"); }
        }

        // Values taken from GuiParm

        /// <summary>
        /// /M/ => ABAP Message Server
        /// </summary>
        public string MessageServerM
        {
            get { return GetValueFromParam("/M/"); }
        }

        /// <summary>
        /// /G/ => ABAP Message Server LogonGroup
        /// </summary>
        public string GroupG
        {
            get { return GetValueFromParam("/G/"); }
        }

        /// <summary>
        /// /S/ => ABAP Message Server Service       
        /// </summary>
        public string ServiceS
        {
            get { return GetValueFromParam("/S/"); }
        }

        /// <summary>
        /// /R/ => ABAP Message Server SystemID
        /// </summary>
        public string SystemIdR
        {
            get { return GetValueFromParam("/R/"); }
        }

        /// <summary>
        /// /H/ => ABAP Host
        /// </summary>
        public string HostH
        {
            get { return GetValueFromParam("/H/"); }
        }

        #endregion

        /// <summary>
        /// Finds the first occurrence of the token and returns the text up to the next '/' or
        /// space. Example: "/M/msg01/S/3600/G/PUBLIC" gives "msg01" for "/M/" and "3600" for "/S/".
        /// Returns null when GuiParm is unset or the token is absent.
        /// </summary>
        private string GetValueFromParam(string token)
        {
            var param = GuiParm;
            if (!param.IsSet())
            {
                return null;
            }
            string value = null;
            // Ordinal search, so "/m/" does not match "/M/".
            var tokenIndex = param.IndexOf(token, StringComparison.Ordinal);
            if (tokenIndex >= 0)
            {
                char[] delimiters = {'/', ' '};
                var tokenValue = param.Substring(tokenIndex + token.Length);
                var endIndex = tokenValue.IndexOfAny(delimiters);
                // An endIndex of 0, a delimiter right after the token, is not treated as an empty
                // value; the whole remaining text is returned instead. With "/H//S/3200", "/H/"
                // yields "/S/3200".
                if (endIndex > 0 && endIndex <= tokenValue.Length - 1)
                {
                    value = tokenValue.Substring(0, endIndex);
                }
                else
                {
                    // No delimiter found means the value runs to the end of GuiParm.
                    value = tokenValue;
                }
            }
            return value;
        }

        private string GetValue(string category, string name)
        {
            // Unset section or entry names short-circuit to null rather than failing the lookup.
            if ((null == _shortcutData) || (!category.IsSet()) || (!name.IsSet()))
            {
                return null;
            }
            if (_shortcutData.ContainsKey(category))
            {
                var categoryData = _shortcutData[category];
                if (categoryData.ContainsKey(name))
                {
                    return categoryData[name];
                }
            }
            return null;
        }

        /// <summary>
        /// Parse the .ses or .sap file
        /// </summary>
        /// <param name="shortcut"></param>
        private void ParseShortcut(string shortcut)
        {
            using (new Footprint())
            {
                try
                {
                    var categories = IniFile.GetCategories(shortcut);
                    foreach (var category in categories)
                    {
                        var data = new Dictionary<string, string>();
                        var keys = IniFile.GetKeys(shortcut, category);
                        foreach (var key in keys)
                        {
                            var value = IniFile.GetIniFileString(shortcut, category, key, "");
                            // Add throws on a duplicate key. The catch below then stops parsing,
                            // and sections not yet read are lost, as is the section in progress.
                            data.Add(key, value);
                            Log.Verbose("SapShortcut Data => Add (" + key + ")");
                        }
                        // Sections are added only once fully read, so a failure midway keeps the
                        // earlier sections and drops the rest.
                        _shortcutData.Add(category, data);
                    }
                }
                catch (Exception ex)
                {
                    // Exceptions are not rethrown, so the constructor always completes.
                    Log.LogException(ex, "ParseIniFile");
                }
            }
        }
    }
}
