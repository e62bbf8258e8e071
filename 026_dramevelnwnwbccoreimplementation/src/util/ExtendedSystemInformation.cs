/*
 * Builds the diagnostic information shown about the running client, in two forms: a list of tables
 * for the system information view and an HTML overview page filled from an embedded template. The
 * tables list starts from the base class collection. When a user is logged in, login and server
 * tables are placed in front of it, and system parameter and display tables are appended at the
 * end. The HTML overview reads the template, then replaces each %PLACEHOLDER% token with
 * connection, login, version and hardware text. Both paths read the active primary connection and
 * the screen list directly each time they run, so nothing is cached between calls.
 */
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.info;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.sapgui_com.api;
using dramevel.nw.nwbc.uiutil.implementation;
using System;
using System.Reflection;
using System.Text;
using System.Drawing;
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.util
{
    /// <summary>
    /// Extends the base system information with data that needs the application runtime: the active
    /// connection, login state, SAP GUI environment and screens. All members are static.
    /// </summary>
    public class ExtendedSystemInformation : BasicSystemInformation
    {
        /// <summary>
        /// The internal constructor keeps outside code from creating instances; callers use the
        /// static members.
        /// </summary>
        internal ExtendedSystemInformation() {}

        /// <summary>
        /// Returns the full list of information tables. The files are registered before the base
        /// tables are built, so the base collection already knows about them.
        /// </summary>
        public static BasicSystemInformation.Tables GetAllSystemInfos()
        {
            // register custom files
            AddOtherImportantFilename(Assembly.GetExecutingAssembly().Location);
            // The SAP GUI server executable is registered only when the environment object exists
            // and reports WinGUI as installed. Otherwise its path is never read.
            if (SapguiEnvironment.INSTANCE != null && SapguiEnvironment.INSTANCE.IsWinguiInstalled)
            {
                AddOtherImportantFilename(SapguiEnvironment.SapguiServerExePath);
            }

            // Everything below adds to or reorders the table list returned by the base class.
            Tables systemInfos = BasicSystemInformation.GetAllSystemInfos();

            // the following information is only availble when logged in
            if (global::dramevel.nw.nwbc.core.implementation.App.FederatedRuntime.IsLoggedIn(null))
            {
                // Both inserts go to index 0, so the order is reversed. The backend table is
                // inserted first, then the login table is pushed in front of it. The final order
                // is login, server, then the base tables.
                systemInfos.Insert(0, ExtendedSystemInformation.GetBackendInformation());
                systemInfos.Insert(0, ExtendedSystemInformation.GetLoginInformation());
            }
            
            // The system parameters and display tables are appended after all base tables, whether
            // or not a user is logged in.
            systemInfos.Add(ExtendedSystemInformation.GetSystemParameters());
            systemInfos.Add(ExtendedSystemInformation.GetDisplayConfiguration());

            return systemInfos;
        }

        /// <summary>
        /// Returns a newly constructed view model. Nothing is filled in here, so any content comes
        /// from the model's own constructor.
        /// </summary>
        internal static SystemInformationViewModel GetSystemOverview()
        {
            SystemInformationViewModel model = new SystemInformationViewModel();

            return model;
        }

        /// <summary>
        /// Produces the HTML overview by replacing tokens in the template string one after another.
        /// If the template could not be loaded, the result is an empty string, and every Replace
        /// leaves it empty. When noBrowserLinks is true, clickable server links are neutralised or
        /// left out.
        /// </summary>
        internal static string GetSystemOverview(string additionalNotes, bool noBrowserLinks)
        {
            // Holds the raw template text. It is the empty string when the embedded resource is
            // missing or fails to load.
            string result = ExtendedSystemInformation.GetSystemOverviewTemplate();

            // replace current date & time
            result = result.Replace("%CURRENTDATE%", DateTime.Now.ToUniversalTime().ToString("yyyy-MM-dd HH:mm UTC"));

           // replace additional notes
            if (additionalNotes.IsSet())
            {
                // Line breaks in the notes become <br> tags so that the text keeps its lines when
                // it is rendered as HTML.
                additionalNotes = additionalNotes.Replace(Environment.NewLine, "<br>");
                result = result.Replace("%ADDITIONALNOTES_BEGIN%", "");
                result = result.Replace("%ADDITIONALNOTES%", additionalNotes);
                result = result.Replace("%ADDITIONALNOTES_END%", "");
            }
            else
            {
                // Without notes, the begin and end markers become the opening and closing of an
                // HTML comment. The whole notes block, including the unreplaced %ADDITIONALNOTES%
                // token, is then hidden in the rendered page.
                result = result.Replace("%ADDITIONALNOTES_BEGIN%", "<!-- ");
                result = result.Replace("%ADDITIONALNOTES_END%", " -->");
            }

            // replace login information
            string serverType = "";
            // serverName, language and username are assigned in both branches below. The other
            // values start empty so they stay blank when there is no connection.
            string serverName;
            string serverBrowserUrlDisplay = "";
            string serverBrowserUrl = "";
            string language;
            string username;
            string abapClient = "";
            var connection = global::dramevel.nw.nwbc.core.implementation.App.FederatedRuntime.ActivePrimaryConnection;
            // With no active primary connection, the page shows "not connected" or "n/a", and the
            // client and server type parts stay empty.
            if (connection != null)
            {
                // Wraps the connection type in brackets with a leading space, for example "
                // [HTTP]", so it can follow the server name directly.
                serverType = " [" + connection.Type + "]";
                // The system ID is preferred, and the connection name is used when no system ID is
                // set.
                serverName = connection.SystemId.IsSet()
                    ? connection.SystemId
                    : connection.Name;
                // The display URL comes from the application's direct startup URL, while the
                // browser login link below uses the connection's HTTPS URL parameter.
                serverBrowserUrlDisplay = global::dramevel.nw.nwbc.core.implementation.App.GetDirectStartupUrl(null);
                serverBrowserUrl = connection.GetSysParamValue(SystemInfoParamT.HTTPS_URL);
                // Includes its own trailing ", " so that the %ABAPCLIENT% token can sit directly
                // before the next field. It stays empty when there is no connection.
                abapClient = "Client: " + connection.Client + ", ";
                username = connection.GetSysParamValue(SystemInfoParamT.CLIENTTERM_USER);
                language = connection.GetSysParamValue(SystemInfoParamT.CLIENTTERM_LOGIN_LANGUAGE);
            }
            else
            {
                serverName = "not connected";
                language = "n/a";
                username = "not connected";
            }
            result = result.Replace("%SERVERTYPE%", serverType);
            result = result.Replace("%SERVERNAME%", serverName);
            // With noBrowserLinks, the link target becomes a no-op JavaScript URL instead of the
            // startup URL.
            result = result.Replace("%SERVERURL%", noBrowserLinks ? "javascript:void(0)" : serverBrowserUrlDisplay);  // NOTE: do not display %SERVERURL% w/o replacing it!
            // When no HTTPS URL is known, including the disconnected case where it stays empty,
            // "not connected" is shown instead.
            result = result.Replace("%SERVERURLDISPLAY%", serverBrowserUrl.IsSet() ? serverBrowserUrl : "not connected");
            // With noBrowserLinks, the "Login in Browser" anchor is dropped completely. Otherwise
            // it opens the HTTPS URL in a new window.
            result = result.Replace("%BROWSERLOGIN%", noBrowserLinks ? "" : "- <a href=\"" + serverBrowserUrl + "\" target=\"_blank\">Login in Browser</a>");
            result = result.Replace("%USERNAME%", username);
            result = result.Replace("%ABAPCLIENT%", abapClient);
            result = result.Replace("%LANGUAGE%", language);

            // The open-windows text is taken from this builder, which is converted right away
            // without anything appended to it.
            StringBuilder openWindowTable = new StringBuilder();
            var openWindowTableString = openWindowTable.ToString();
        
            // Uses the same marker scheme as the additional notes. Content is shown between the
            // markers, or the markers become an HTML comment that hides the section.
            if (openWindowTableString.IsSet())
            {
                result = result.Replace("%OPENWINDOWS_BEGIN%", "");
                result = result.Replace("%OPENWINDOWS%", openWindowTableString);
                result = result.Replace("%OPENWINDOWS_END%", "");
            }
            else
            {
                result = result.Replace("%OPENWINDOWS_BEGIN%", "<!-- ");
                result = result.Replace("%OPENWINDOWS_END%", " -->");
            }

            // replace installer information
            result = result.Replace("%COMMANDLINE%", Environment.CommandLine);

            // replace system information
            result = result.Replace("%LOCALE%", System.Threading.Thread.CurrentThread.CurrentCulture.EnglishName + " [" + System.Threading.Thread.CurrentThread.CurrentCulture.IetfLanguageTag + "]");

            // The permissions row is inserted as a complete table row only when running as
            // administrator. Otherwise the token is removed with nothing in its place.
            result = result.Replace("%ISADMIN%", IsAdministrator ? "<tr><td style=\"vertical-align: top;\">Permissions:</td><td>Running with Administrator rights</td></tr>" : "");

            result = result.Replace("%NWBCVERSION%", InstalledNwbc);
            // The cast yields null for any connection that is not an HttpConnection. In that case,
            // and when there is no connection, the server version row is omitted.
            var serverConnection = App.FederatedRuntime.ActivePrimaryConnection as HttpConnection;
            result = result.Replace("%NWBCSERVERVERSION%", serverConnection != null ? "<tr><td>NWBC Server Version:</td><td>" + serverConnection.GetSysParamValue(SystemInfoParamT.NWBC_VERSION) + "</td></tr>" : "");
            // A null SAP GUI version is written as the literal text "<null>" rather than left
            // empty.
            result = result.Replace("%SAPGUIVERSION%", InstalledSapGui ?? "<null>");
            result = result.Replace("%IEVERSION%", InstalledInternetExplorer);
            result = result.Replace("%DOTNETVERSION%", InstalledDotNetRuntime);
            result = result.Replace("%JAVAVERSION%", InstalledJavaPlugin);
            result = result.Replace("%OPERATINGSYSTEM%", OperatingSystem);
            result = result.Replace("%COMPUTERTYPE%", ComputerTypeAndVendor());
            result = result.Replace("%CPU%", CpuTypeAndSpeed());
            result = result.Replace("%PHYSICALMEMORY%", PhysicalMemory);
            result = result.Replace("%GRAPHICSCARD%", GraphicsCard);
            // Fills in the HTML table rows built by the DisplayConfiguration property, one row per
            // screen.
            result = result.Replace("%DISPLAYCONFIGURATION%", DisplayConfiguration);
            result = result.Replace("%DIRECTXVERSION%", InstalledDirectX);
            return result;
        }

        /// <summary>
        /// Passes through the version string reported by the SAP GUI environment, which can be
        /// null.
        /// </summary>
        internal static string InstalledSapGui
        {
            get
            {
                return SapguiEnvironment.SapGuiVersion;
            }
        }

        /// <summary>
        /// Loads the embedded HTML template from this assembly and decodes it as UTF-8. A missing
        /// resource or any exception gives an empty string, with exceptions logged, so callers
        /// never have to handle a failure here.
        /// </summary>
        private static string GetSystemOverviewTemplate()
        {
            try
            {
                var resName = "dramevel.nw.nwbc.core.implementation.supportability.SystemOverview.html";
                using (var stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resName))
                {
                    if (stream != null)
                    {
                        // The buffer is sized from the stream length, which is then cast to int
                        // for the single Read call.
                        long length = stream.Length;
                        byte[] bytes = new byte[length];
                        int readBytesCount = stream.Read(bytes, 0, ((int)length));
                        // One Read can return fewer bytes than requested. That case is only
                        // logged, and decoding still goes ahead on the whole buffer.
                        if (readBytesCount != length)
                        {
                            Log.Error("Failed to read system info template completely.");
                        }
                        return new UTF8Encoding().GetString(bytes);
                    }
                    else
                    {
                        return "";
                    }
                }
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Failed to get SystemOverview template");
                return "";
            }
        }

        /// <summary>
        /// Combines product version, build date formatted as yyyy-MM-dd HH:mm, codeline, build type
        /// and installation date into one line for the %NWBCVERSION% token.
        /// </summary>
        internal static string InstalledNwbc
        {
            get
            {
                return ProductVersion
                    + ", Built: " + BuildDate.ToString("yyyy-MM-dd HH:mm")
                    + " (Codeline: " + Codeline + ", " + BuildType + " Build)"
                    + ", Installed: " + InstallationDate;
            }
        }

        /// <summary>
        /// Returns the display configuration as backend table
        /// </summary>
        public static Table GetDisplayConfiguration()
        {
            // Builds a five-column table with one row per screen. The table description includes
            // the current DPI value.
            using (new Footprint())
            {
                // Columns: "Primary", "DeviceName", "Depth", "Bounds", "WorkingArea"
                Table table = new Table(null, "Primary", "DeviceName", "Depth", "Bounds", "WorkingArea");
                String configName = "Display Configuration";
                configName = configName + " (" + UiUtil.GetDpi() + "dpi)";
                table.Description = configName; 

                System.Windows.Forms.Screen[] screens = System.Windows.Forms.Screen.AllScreens;
                foreach (System.Windows.Forms.Screen screen in screens)
                {
                    // The primary screen is marked "X" and the others get an empty string. The
                    // device name is passed through the zero-terminated-string helper before it is
                    // stored.
                    table.AddRow(new Object[] { screen.Primary ? "X" : "", BcUtility.FromZeroTerminatedString(screen.DeviceName), screen.BitsPerPixel, RectangleToString(screen.Bounds), RectangleToString(screen.WorkingArea) });
                }
                return table;
            }
        }

        /// <summary>
        /// Returns a rectangle as a string like "1680x1050 @  0,0  "
        /// </summary>
        private static String RectangleToString(Rectangle rectangle)
        {
            // Widths and X values are left-padded to 4 characters, and heights and Y values are
            // right-padded to 4, so values in a column line up. Padding never truncates. For
            // example, 800x600 at (-1920,0) becomes " 800x600  @ -1920,0   ".
            StringBuilder sb = new StringBuilder();
            sb.Append(rectangle.Width.ToString().PadLeft(4));
            sb.Append("x");
            sb.Append(rectangle.Height.ToString().PadRight(4));
            sb.Append(" @ ");
            sb.Append(rectangle.X.ToString().PadLeft(4));
            sb.Append(",");
            sb.Append(rectangle.Y.ToString().PadRight(4));
            return sb.ToString();
        }

        public static String DisplayConfiguration
        {
            get
            {
                // Produces one HTML table row per screen with four cells: primary marker, device
                // name, colour depth and bounds plus, where needed, the working area.
                StringBuilder result = new StringBuilder();
                System.Windows.Forms.Screen[] screens = System.Windows.Forms.Screen.AllScreens;
                int maxDeviceNameWidth = 0;
                // The first pass measures the longest device name after trimming at the zero
                // terminator. The rows below are written without using that width.
                foreach (System.Windows.Forms.Screen screen in screens)
                {
                    maxDeviceNameWidth = Math.Max(maxDeviceNameWidth, BcUtility.FromZeroTerminatedString(screen.DeviceName).Length);
                }

                bool isMultiscreen = screens.Length > 1;
                foreach (System.Windows.Forms.Screen screen in screens)
                {
                    result.AppendLine().Append("<tr><td>");

                    // "(Primary)" appears only when there is more than one screen. With a single
                    // screen, the first cell stays empty.
                    if (isMultiscreen)
                    {
                        result.Append(screen.Primary ? "(Primary)" : "");
                    }
                    result.Append("</td><td>");
                    result.Append(BcUtility.FromZeroTerminatedString(screen.DeviceName));
                    result.Append("</td><td>");
                    result.Append(screen.BitsPerPixel).Append("bit  ");
                    result.Append("</td><td>");
                    result.Append(RectangleToString(screen.Bounds));
                    result.Append("</td><td>");
                    // The working area is added only when it differs from the full bounds, for
                    // example when a taskbar takes up part of the screen.
                    if (screen.Bounds != screen.WorkingArea)
                    {
                        result.Append("  WorkingArea: ").Append(RectangleToString(screen.WorkingArea));
                    }
                    result.AppendLine("</td></tr>");
                }
                return result.ToString();
            }
        }

        /// <summary>
        /// Produces the same per-screen data as plain text. Fields are separated by tabs, and the
        /// primary marker comes at the end of the line instead of in its own column.
        /// </summary>
        public static String DisplayConfiguration2
        {
            get
            {
                StringBuilder result = new StringBuilder();
                System.Windows.Forms.Screen[] screens = System.Windows.Forms.Screen.AllScreens;
                bool isMultiscreen = screens.Length > 1;
                // Counts the screens written so far, so the last line can be recognised.
                int isCount = 0;

                foreach (System.Windows.Forms.Screen screen in screens)
                {
                    isCount++;

                    result.Append(BcUtility.FromZeroTerminatedString(screen.DeviceName));
                    result.Append("\t");
                    result.Append(screen.BitsPerPixel).Append("bit  ");
                    result.Append("\t");
                    result.Append(RectangleToString(screen.Bounds));
                    result.Append("\t");
                    if (screen.Bounds != screen.WorkingArea)
                    {
                        result.Append("WorkingArea: ").Append(RectangleToString(screen.WorkingArea));
                    }
                    if (isMultiscreen)
                    {
                        result.Append(screen.Primary ? " (Primary)" : "");
                    }
                    // A newline is written between entries but not after the last one. With two
                    // screens, the first gets "\n" because 1 != 2, and the second does not.
                    if (isCount != screens.Length)
                    {
                        result.Append("\n");
                    }
                }
                return result.ToString();
            }
        }

        /// <summary>
        /// Returns the system parameters as backend table
        /// </summary>
        public static Table GetSystemParameters()
        {
            // Builds a Name/Value table from four WPF SystemParameters flags. The boolean values
            // are stored as they are, not turned into text.
            using (new Footprint())
            {
                // Columns: "Name", "Value"
                Table table = new Table(null, "Name", "Value");
                table.Description = "System Parameters";
                
                table.AddRow(new Object[] { "IsMiddleEastEnabled: ", System.Windows.SystemParameters.IsMiddleEastEnabled });
                table.AddRow(new Object[] { "IsRemotelyControlled: ", System.Windows.SystemParameters.IsRemotelyControlled });
                table.AddRow(new Object[] { "IsRemoteSession: ", System.Windows.SystemParameters.IsRemoteSession });
                table.AddRow(new Object[] { "IsSlowMachine: ", System.Windows.SystemParameters.IsSlowMachine });

                return table;
            }
        }
        
        /// <summary>
        /// Returns the login information as backend table
        /// </summary>
        public static Table GetLoginInformation()
        {
            // Builds a Name/Value table of logon details from the active primary connection. With
            // no connection, the table has only its description and no rows.
            using (new Footprint())
            {
                // Columns: "Name", "Value"
                Table table = new Table(null, "Name", "Value");
                table.Description = "Logon Information";
                Connection activePrimaryConnection = App.FederatedRuntime.ActivePrimaryConnection;
                if (activePrimaryConnection != null)
                {
                    table.AddRow(new Object[] { "ConnectionType: ", activePrimaryConnection.Type });
                    // Shows either the connection name or the system ID, never both. The label
                    // changes to match which one is shown.
                    if (!activePrimaryConnection.SystemId.IsSet())
                    {
                        table.AddRow(new Object[] { "Connection: ", activePrimaryConnection.Name });
                    }
                    else
                    {
                        table.AddRow(new Object[] { "Server: ", activePrimaryConnection.SystemId });
                    }
                    table.AddRow(new Object[] { "URL: ", activePrimaryConnection.GetSysParamValue(SystemInfoParamT.HTTPS_URL) });
                    // The ABAP client row is added only for HTTP and WEBGUI connection types.
                    if (activePrimaryConnection.Type == ConnectionType.HTTP || activePrimaryConnection.Type == ConnectionType.WEBGUI)
                    {
                        table.AddRow(new Object[] { "ABAP Client: ", activePrimaryConnection.Client });
                    }
                    table.AddRow(new Object[] { "LogonUser: ", activePrimaryConnection.GetSysParamValue(SystemInfoParamT.CLIENTTERM_USER) });
                    table.AddRow(new Object[] { "LoginLanguage: ", activePrimaryConnection.Language });
                }

                return table;
            }
        }

        /// <summary>
        /// Returns the backend information as backend table
        /// </summary>
        public static Table GetBackendInformation()
        {
            // Builds a Name/Value/Description table about the server. If anything in the try block
            // throws, the error is logged and the table is returned with whatever rows were added
            // before the failure. A missing connection fails at the first property access and
            // gives an empty table.
            using (new Footprint())
            {
                Connection activePrimaryConnection = global::dramevel.nw.nwbc.core.implementation.App.FederatedRuntime.ActivePrimaryConnection;
                // Columns: "Name", "Value", "Description"
                Table table = new Table(null, "Name", "Value", "Description");
                table.Description = "Server Information";

                try
                {
                    var type = activePrimaryConnection.Type;
                    // Only HTTP connections count as ABAP here. The system ID, client and user
                    // profile rows are added only for them.
                    bool isAbapConnection = type == ConnectionType.HTTP;

                    // Because this stays null, AddRow always takes its three-column branch, which
                    // matches the three columns declared above.
                    object connection = null;
                    AddRow(table, connection, "ConnectionType: ", type);
                    AddRow(table, connection, "ServerName: ", activePrimaryConnection.ServerName);
                    AddRow(table, connection, "LoginLanguage: ", activePrimaryConnection.Language);
                    AddRow(table, connection, "LogonUserName: ", activePrimaryConnection.CurrentUser);
                    if (isAbapConnection)
                    {
                        AddRow(table, connection, "SystemID: ", activePrimaryConnection.SystemId);
                        AddRow(table, connection, "ABAP Client: ", activePrimaryConnection.Client);
                        AddRow(table, connection, "Fullname: ", activePrimaryConnection.GetSysParamValue(SystemInfoParamT.USER_NAME_FULL));
                        AddRow(table, connection, "Forename: ", activePrimaryConnection.GetSysParamValue(SystemInfoParamT.USER_NAME_FULL));
                        AddRow(table, connection, "Surname: ", activePrimaryConnection.GetSysParamValue(SystemInfoParamT.USERNAME_LAST));
                        AddRow(table, connection, "Email: ", activePrimaryConnection.GetSysParamValue(SystemInfoParamT.USER_EMAIL_POST));
                        AddRow(table, connection, "AccessibilityMode: ", activePrimaryConnection.GetSysParamValue(SystemInfoParamT.NWBC_ACCESSIBILITY_MODE));
                        AddRow(table, connection, "Time Zone: ", activePrimaryConnection.GetSysParamValue(SystemInfoParamT.USER_TIME_ZONE));
                        AddRow(table, connection, "Date Format: ", activePrimaryConnection.GetSysParamValue(SystemInfoParamT.SYSTEM_DATE_FORMAT));
                        AddRow(table, connection, "Time Format: ", activePrimaryConnection.GetSysParamValue(SystemInfoParamT.SYSTEM_TIME_FORMAT));
                        AddRow(table, connection, "Decimal Notation: ", activePrimaryConnection.GetSysParamValue(SystemInfoParamT.SYSTEM_DECIMAL_NOTATION));
                        AddRow(table, connection, "ShowTransactionCodes: ", activePrimaryConnection.GetSysParamValue(SystemInfoParamT.USER_SHOW_TRANSACTION_CODES));
                        AddRow(table, connection, "RolesKey: ", activePrimaryConnection.GetSysParamValue(SystemInfoParamT.USERROLES_KEY));
                        AddRow(table, connection, "RolesLastChanged: ", activePrimaryConnection.GetSysParamValue(SystemInfoParamT.ROLES_LAST_CHANGED));
                    }
                }
                catch (Exception ex)
                {
                    Log.LogException(ex, "Failed to get backend information");
                }

                return table;
            }
        }

        /// <summary>
        /// Adds one row to the table. A description is used only when exactly one is passed; zero
        /// or several give an empty description. A non-null connection adds a leading fourth cell,
        /// so that form needs a table with four columns.
        /// </summary>
        private static void AddRow(Table table, object connection, object name, object value, params object[] description)
        {
            object desc = description.Length == 1 ? description[0] : "";
            if (connection == null)
            {
                table.AddRow(new[] { name, value, desc });
            }
            else
            {
                table.AddRow(new[] { connection, name, value, desc });
            }
        }

    }
}
