/*
 * Builds and holds the text for a system information view: localized labels and section headings,
 * plus values describing the session, software, hardware and graphics of the running client. The
 * constructor calls TranslateTexts once. That method first fills every label through
 * Translation.Get. It then composes the session strings from the active primary connection, and
 * copies software and hardware values from BasicSystemInformation and ExtendedSystemInformation.
 * Every value lands in a property whose setter stores it and raises SendPropertyChanged, so a
 * bound view refreshes whenever TranslateTexts runs again. The command hooks required by the
 * ViewModel base are empty because this view model offers no commands.
 */
using System;
using System.Threading;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.info;

namespace dramevel.nw.nwbc.core.implementation.util
{
    /// <summary>
    /// View model with one string property per label or value; the base ViewModel supplies
    /// SendPropertyChanged and the command activation hooks overridden at the end.
    /// </summary>
    public class SystemInformationViewModel : ViewModel
    {
        /// <summary>
        /// Each field backs the property of the same name and starts null. Permissions,
        /// PermissionsLable and NwbcServerVersion stay null unless their conditions in
        /// TranslateTexts hold.
        /// </summary>
        private string _permissions;
        private string _permissionsLable;
        private string _title;
        private string _date;
        private string _session;
        private string _serverlabel;
        private string _server;
        private string _userLabel;
        private string _user;
        private string _process;
        private string _commandlineLabel;
        private string _commandline;
        private string _localeLabel;
        private string _locale;
        private string _software;
        private string _nwbcVersion;
        private string _nwbcVersionLabel;
        private string _nwbcServerVersionLabel;
        private string _nwbcServerVersion;
        private string _sapGuiVersion;
        private string _sapGuiVersionLabel;
        private string _ieVersionLabel;
        private string _ieVersion;
        private string _dotNetVersion;
        private string _dotNetVersionLabel;
        private string _javaVersionLabel;
        private string _javaVersion;
        private string _osVersion;
        private string _osVersionLabel;
        private string _hardware;
        private string _computerType;
        private string _computerTypelabel;
        private string _cpu;
        private string _cpuLabel;
        private string _memoryLabel;
        private string _memory;
        private string _graphics;
        private string _graphicsCard;
        private string _graphicsCardLabel;
        private string _displayLabel;
        private string _display;
        private string _directX;
        private string _directXLabel;

        /// <summary>
        /// Recomputes every label and value in place, so calling it again picks up a changed
        /// language, connection or culture. Values assigned inside the administrator and HTTP
        /// branches are not reset when a later call skips those branches, so the earlier text stays
        /// visible.
        /// </summary>
        internal void TranslateTexts()
        {
            // Static labels and group headings come first; the session block below reads the
            // client, language and not-connected texts separately because it builds composite
            // strings from them.
            Title = Translation.Get(NwbcTextID.SH_SYSTEM_INFO);
            Session = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_SYSINFO_SESSION);
            ServerLabel = Translation.Get(NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_SERVER);
            UserLabel = Translation.Get(NwbcTextID.TXT_NWBC_PROPERTY_SG_USER);
            Process = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_SYSINFO_PROCESS);
            CommandLineLabel = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_CMDLINE);
            LocaleLabel = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_LOCALE);
            Software = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_SYSINFO_SOFTWARE);
            NwbcVersionLabel = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_CLIENTVERSION);
            NwbcServerVersionLabel = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_SERVERVERSION);
            SapGuiVersionLabel = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_GUIVERSION);
            IeVersionLabel = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_IEVERSION);
            DotNetVersionLabel = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_DOTNETVERSION);
            JavaVersionLabel = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_JAVAVERSION);
            OsVersionLabel = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_OSVERSION);
            Hardware = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_SYSINFO_HARDWARE);
            ComputerTypeLabel = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_PCTYPE);
            CpuLabel = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_CPU);
            MemoryLabel = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_MEM);
            Graphics = Translation.Get(NwbcTextID.TXT_NWBC_CATEGORY_SYSINFO_GRAPHICS);
            GraphicsCardLabel = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_GRFC);
            DisplayLabel = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_DSPL);
            DirectXLabel = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_DXVERSION);

            // ---- populate session group
            String appendText = "";
            // Left without an initializer because both branches of the connection check assign it,
            // which satisfies definite assignment.
            String system;
            // User and applicationServer start empty so the composite strings below still work
            // when no connection exists; the IsSet check on the server line depends on the empty
            // default.
            String user = "";
            String applicationServer = "";
            // Language and client start as bare label text; the branches below append the actual
            // value or "n/a" to them.
            String language = Translation.Get(NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_LANGUAGE);
            String client = Translation.Get(NwbcTextID.TXT_NWBC_PROPERTY_RT_CONN_CLIENT);
            String notConnected = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_NOTCONNECTED);

            // The active primary connection is read once here and again further down for the
            // HTTP-only server version, so both reads normally see the same connection.
            Connection conn = App.FederatedRuntime.ActivePrimaryConnection;
            if (conn != null)
            {
                // Only a live connection contributes the bracketed type suffix; if conn.Type
                // prints as T, appendText becomes " [T]", and it stays empty when disconnected.
                appendText = " [" + conn.Type + "]";
                // The system ID is preferred, and the connection name is used when the ID is not
                // set.
                system = conn.SystemId.IsSet() ? conn.SystemId : conn.Name;
                // ReSharper disable once RedundantArgumentDefaultValue
                App.GetDirectStartupUrl(null);
                // The application server comes from the connection's system parameters and may be
                // unset, which the Server line handles by showing the not-connected text.
                applicationServer = conn.GetSysParamValue(SystemInfoParamT.ApplicationServer);
                // The trailing ", " lets the User line append the language text directly; with
                // client label C and client 100 this yields "C 100, ".
                client = client + " " + conn.Client + ", ";
                user = conn.CurrentUser;
                // With language label L and connection language EN this gives "L EN".
                language = language + " " + conn.Language;
            }
            else
            {
                // Without a connection the system and user slots both show the translated
                // not-connected text.
                system = notConnected;
                language = language + " n/a";
                // The comma here sits before the space, not after it, so the disconnected User
                // text reads "C n/a ,L n/a" inside the parentheses.
                client = client + " n/a ,";
                user = notConnected;
            }
            // Format is system (application server) [type]. Connected with system S, server A and
            // type T gives "S (A) [T]". Disconnected gives "N (N)" where N is the not-connected
            // text, with no type suffix.
            Server = system + " (" + (applicationServer.IsSet()? applicationServer : notConnected) + ")" + appendText;
            // Format is user (client, language). Connected user U with client 100 and language EN
            // gives "U (C 100, L EN)" for labels C and L.
            User = user + " (" + client + language + ")";
            // Environment.CommandLine returns the full command line of the process, including the
            // executable path and every argument.
            CommandLine = Environment.CommandLine;
            // Uses the calling thread's culture, for example "English (United States) [en-US]", so
            // the result depends on which thread runs TranslateTexts.
            Locale = Thread.CurrentThread.CurrentCulture.EnglishName + " [" +
                     Thread.CurrentThread.CurrentCulture.IetfLanguageTag + "]";
            // The permissions text and its label are set only for an administrator; otherwise both
            // remain null on a first call.
            if (BasicSystemInformation.IsAdministrator)
            {
                Permissions = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_PERMISSIONS);
                PermissionsLable = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_PERMISSIONSLBL);
            }

            // ---- populate software group
            NwbcVersion = ExtendedSystemInformation.InstalledNwbc;

            // Only an HttpConnection yields a server version; for any other connection type, or no
            // connection, the cast gives null and NwbcServerVersion is left unchanged. The label
            // is set again to the same text assigned earlier.
            var httpConn = App.FederatedRuntime.ActivePrimaryConnection as HttpConnection;
            if (httpConn != null)
            {
                NwbcServerVersionLabel = Translation.Get(NwbcTextID.TXT_NWBC_SYSINFO_SERVERVERSION);
                NwbcServerVersion = httpConn.GetSysParamValue(SystemInfoParamT.ServiceRequestVersion);
            }

            // A null SAP GUI result is replaced with the literal "<null>"; the other software
            // values are passed through exactly as returned, null included.
            SapGuiVersion = ExtendedSystemInformation.InstalledSapGui ?? "<null>";
            IeVersion = BasicSystemInformation.InstalledInternetExplorer;
            DotNetVersion = BasicSystemInformation.InstalledDotNetRuntime;
            JavaVersion = BasicSystemInformation.InstalledJavaPlugin;
            OsVersion = BasicSystemInformation.OperatingSystem;

            // ---- populate hardware group
            ComputerType = BasicSystemInformation.ComputerTypeAndVendor();
            // Hardware values are fetched synchronously on each call, so TranslateTexts costs
            // whatever these queries cost.
            Cpu = BasicSystemInformation.CpuTypeAndSpeed();
            Memory = BasicSystemInformation.PhysicalMemory;

            // ---- populate graphics group
            GraphicsCard = BasicSystemInformation.GraphicsCard2;
            // The display description comes from ExtendedSystemInformation, while the graphics
            // card and DirectX values come from BasicSystemInformation.
            Display = ExtendedSystemInformation.DisplayConfiguration2;
            DirectX = BasicSystemInformation.InstalledDirectX;
        }

        /// <summary>
        /// Internal constructor that populates everything immediately. An instance is complete on
        /// creation, but construction performs all the connection and system queries of
        /// TranslateTexts on the constructing thread.
        /// </summary>
        internal SystemInformationViewModel()
        {
            TranslateTexts();
        }


        /// <summary>
        /// The permissions label
        /// </summary>
        public string Permissions
        {
            // All properties follow one pattern: the getter returns the backing field, and the
            // setter stores the value and raises change notification.
            get { return _permissions; }
            set
            {
                _permissions = value;
                // Notification is raised on every assignment, even when the value is unchanged.
                // The string passed must equal the property name exactly, or bound controls will
                // not refresh.
                SendPropertyChanged("Permissions");
            }
        }


        /// <summary>
        /// The permissions label
        /// </summary>
        public string PermissionsLable
        {
            get { return _permissionsLable; }
            set
            {
                _permissionsLable = value;
                // The notified name matches the property's own spelling, so bindings must use
                // PermissionsLable as written.
                SendPropertyChanged("PermissionsLable");
            }
        }


        /// <summary>
        /// The title
        /// </summary>
        public string Title
        {
            get { return _title; }
            set
            {
                _title = value;
                // Title is assigned only through TranslateTexts, from the system info heading
                // text.
                SendPropertyChanged("Title");
            }
        }


        /// <summary>
        /// The date
        /// </summary>
        public string Date
        {
            get { return _date; }
            set
            {
                _date = value;
                SendPropertyChanged("Date");
            }
        }


        /// <summary>
        /// The session Info
        /// </summary>
        public string Session
        {
            get { return _session; }
            set
            {
                _session = value;
                SendPropertyChanged("Session");
            }
        }


        /// <summary>
        /// The server label
        /// </summary>
        public string ServerLabel
        {
            get { return _serverlabel; }
            set
            {
                _serverlabel = value;
                SendPropertyChanged("ServerLabel");
            }
        }


        /// <summary>
        /// The server info
        /// </summary>
        public string Server
        {
            get { return _server; }
            set
            {
                _server = value;
                // Holds the composite system, application server and connection type string built
                // in TranslateTexts.
                SendPropertyChanged("Server");
            }
        }

        /// <summary>
        /// The user label
        /// </summary>
        public string UserLabel
        {
            get { return _userLabel; }
            set
            {
                _userLabel = value;
                SendPropertyChanged("UserLabel");
            }
        }


        /// <summary>
        /// The user info
        /// </summary>
        public string User
        {
            get { return _user; }
            set
            {
                _user = value;
                // Holds the composite user, client and language string built in TranslateTexts.
                SendPropertyChanged("User");
            }
        }

        /// <summary>
        /// The process info
        /// </summary>
        public string Process
        {
            get { return _process; }
            set
            {
                _process = value;
                SendPropertyChanged("Process");
            }
        }


        /// <summary>
        /// The command line arguments label
        /// </summary>
        public string CommandLineLabel
        {
            get { return _commandlineLabel; }
            set
            {
                _commandlineLabel = value;
                SendPropertyChanged("CommandLineLabel");
            }
        }


        /// <summary>
        /// The command line arguments value
        /// </summary>
        public string CommandLine
        {
            get { return _commandline; }
            set
            {
                _commandline = value;
                // Set from Environment.CommandLine, so it contains the raw argument text as passed
                // to the process.
                SendPropertyChanged("CommandLine");
            }
        }


        /// <summary>
        /// The locale label
        /// </summary>
        public string LocaleLabel
        {
            get { return _localeLabel; }
            set
            {
                _localeLabel = value;
                SendPropertyChanged("LocaleLabel");
            }
        }


        /// <summary>
        /// The locale value
        /// </summary>
        public string Locale
        {
            get { return _locale; }
            set
            {
                _locale = value;
                // Combines the culture's English name and its IETF tag in square brackets.
                SendPropertyChanged("Locale");
            }
        }



        /// <summary>
        /// Software group info
        /// </summary>
        public string Software
        {
            get { return _software; }
            set
            {
                _software = value;
                SendPropertyChanged("Software");
            }
        }


        /// <summary>
        /// The NWBC version
        /// </summary>
        public string NwbcVersion
        {
            get { return _nwbcVersion; }
            set
            {
                _nwbcVersion = value;
                SendPropertyChanged("NwbcVersion");
            }
        }

        /// <summary>
        /// The NWBC version
        /// </summary>
        public string NwbcVersionLabel
        {
            get { return _nwbcVersionLabel; }
            set
            {
                _nwbcVersionLabel = value;
                SendPropertyChanged("NwbcVersionLabel");
            }
        }


        /// <summary>
        /// The NWBC version of the server
        /// </summary>
        public string NwbcServerVersionLabel
        {
            get { return _nwbcServerVersionLabel; }
            set
            {
                _nwbcServerVersionLabel = value;
                SendPropertyChanged("NwbcServerVersionLabel");
            }
        }


        /// <summary>
        /// The NWBC version of the server
        /// </summary>
        public string NwbcServerVersion
        {
            get { return _nwbcServerVersion; }
            set
            {
                _nwbcServerVersion = value;
                // Stays null unless the active primary connection is an HttpConnection when
                // TranslateTexts runs.
                SendPropertyChanged("NwbcServerVersion");
            }
        }


        /// <summary>
        /// The SAPgui version
        /// </summary>
        public string SapGuiVersion
        {
            get { return _sapGuiVersion; }
            set
            {
                _sapGuiVersion = value;
                // Never null after TranslateTexts, because a missing SAP GUI value becomes the
                // literal "<null>".
                SendPropertyChanged("SapGuiVersion");
            }
        }


        /// <summary>
        /// The SAPgui version 
        /// </summary>
        public string SapGuiVersionLabel
        {
            get { return _sapGuiVersionLabel; }
            set
            {
                _sapGuiVersionLabel = value;
                SendPropertyChanged("SapGuiVersionLabel");
            }
        }


        /// <summary>
        /// The internet explorer version
        /// </summary>
        public string IeVersionLabel
        {
            get { return _ieVersionLabel; }
            set
            {
                _ieVersionLabel = value;
                SendPropertyChanged("IeVersionLabel");
            }
        }


        /// <summary>
        /// The internet explorer version
        /// </summary>
        public string IeVersion
        {
            get { return _ieVersion; }
            set
            {
                _ieVersion = value;
                // Receives BasicSystemInformation.InstalledInternetExplorer unchanged.
                SendPropertyChanged("IeVersion");
            }
        }


        /// <summary>
        /// The dot net version
        /// </summary>
        public string DotNetVersion
        {
            get { return _dotNetVersion; }
            set
            {
                _dotNetVersion = value;
                SendPropertyChanged("DotNetVersion");
            }
        }


        /// <summary>
        /// The dot net version 
        /// </summary>
        public string DotNetVersionLabel
        {
            get { return _dotNetVersionLabel; }
            set
            {
                _dotNetVersionLabel = value;
                SendPropertyChanged("DotNetVersionLabel");
            }
        }


        /// <summary>
        /// The java version
        /// </summary>
        public string JavaVersionLabel
        {
            get { return _javaVersionLabel; }
            set
            {
                _javaVersionLabel = value;
                SendPropertyChanged("JavaVersionLabel");
            }
        }


        /// <summary>
        /// The java version
        /// </summary>
        public string JavaVersion
        {
            get { return _javaVersion; }
            set
            {
                _javaVersion = value;
                SendPropertyChanged("JavaVersion");
            }
        }


        /// <summary>
        /// The OS version
        /// </summary>
        public string OsVersion
        {
            get { return _osVersion; }
            set
            {
                _osVersion = value;
                // Receives BasicSystemInformation.OperatingSystem unchanged.
                SendPropertyChanged("OsVersion");
            }
        }

        /// <summary>
        /// The OS version
        /// </summary>
        public string OsVersionLabel
        {
            get { return _osVersionLabel; }
            set
            {
                _osVersionLabel = value;
                SendPropertyChanged("OsVersionLabel");
            }
        }



        /// <summary>
        /// Hardware info
        /// </summary>
        public string Hardware
        {
            get { return _hardware; }
            set
            {
                _hardware = value;
                SendPropertyChanged("Hardware");
            }
        }


        /// <summary>
        /// The computer type
        /// </summary>
        public string ComputerType
        {
            get { return _computerType; }
            set
            {
                _computerType = value;
                // Filled from BasicSystemInformation.ComputerTypeAndVendor, which is called on
                // every TranslateTexts run.
                SendPropertyChanged("ComputerType");
            }
        }

        /// <summary>
        /// The computer type
        /// </summary>
        public string ComputerTypeLabel
        {
            get { return _computerTypelabel; }
            set
            {
                _computerTypelabel = value;
                SendPropertyChanged("ComputerTypeLabel");
            }
        }


        /// <summary>
        /// The cpu
        /// </summary>
        public string Cpu
        {
            get { return _cpu; }
            set
            {
                _cpu = value;
                SendPropertyChanged("Cpu");
            }
        }


        /// <summary>
        /// The cpu
        /// </summary>
        public string CpuLabel
        {
            get { return _cpuLabel; }
            set
            {
                _cpuLabel = value;
                SendPropertyChanged("CpuLabel");
            }
        }


        /// <summary>
        /// The installed memory
        /// </summary>
        public string MemoryLabel
        {
            get { return _memoryLabel; }
            set
            {
                _memoryLabel = value;
                SendPropertyChanged("MemoryLabel");
            }
        }


        /// <summary>
        /// The installed memory
        /// </summary>
        public string Memory
        {
            get { return _memory; }
            set
            {
                _memory = value;
                // Receives BasicSystemInformation.PhysicalMemory as text, in whatever form that
                // source produces.
                SendPropertyChanged("Memory");
            }
        }



        /// <summary>
        /// Graphics group info
        /// </summary>
        public string Graphics
        {
            get { return _graphics; }
            set
            {
                _graphics = value;
                SendPropertyChanged("Graphics");
            }
        }


        /// <summary>
        /// The graphics card
        /// </summary>
        public string GraphicsCard
        {
            get { return _graphicsCard; }
            set
            {
                _graphicsCard = value;
                // Filled from BasicSystemInformation.GraphicsCard2.
                SendPropertyChanged("GraphicsCard");
            }
        }


        /// <summary>
        /// The graphics card
        /// </summary>
        public string GraphicsCardLabel
        {
            get { return _graphicsCardLabel; }
            set
            {
                _graphicsCardLabel = value;
                SendPropertyChanged("GraphicsCardLabel");
            }
        }


        /// <summary>
        /// The displays
        /// </summary>
        public string DisplayLabel
        {
            get { return _displayLabel; }
            set
            {
                _displayLabel = value;
                SendPropertyChanged("DisplayLabel");
            }
        }


        /// <summary>
        /// The displays
        /// </summary>
        public string Display
        {
            get { return _display; }
            set
            {
                _display = value;
                // Filled from ExtendedSystemInformation.DisplayConfiguration2.
                SendPropertyChanged("Display");
            }
        }

        /// <summary>
        /// The DirectX version
        /// </summary>
        public string DirectX
        {
            get { return _directX; }
            set
            {
                _directX = value;
                // Filled from BasicSystemInformation.InstalledDirectX.
                SendPropertyChanged("DirectX");
            }
        }

        /// <summary>
        /// The DirectX label
        /// </summary>
        public string DirectXLabel
        {
            get { return _directXLabel; }
            set
            {
                _directXLabel = value;
                SendPropertyChanged("DirectXLabel");
            }
        }

        #region Command handling

        /// <summary>
        /// Intentionally empty: this view model exposes no commands, so there is nothing to
        /// unregister when it is deactivated.
        /// </summary>
        internal override void DeactivateCommands()
        {
        }


        /// <summary>
        /// Intentionally empty for the same reason; activation leaves the view model unchanged, and
        /// its data is refreshed only by calling TranslateTexts.
        /// </summary>
        internal override void ActivateCommands()
        {
        }

        #endregion Command handling
    }
}
