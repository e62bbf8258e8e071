/*
 * Shared base for the URL and shortcut launch handlers. The constructor creates and starts the
 * desktop agent client, so subclass Start overrides can query it at once; the base Start only
 * closes the pipe. When no running instance takes the request, OpenSelectionWindow decides where
 * NWBC.exe is launched from. With more than one installed client for the handler type, a WPF
 * window lets the user choose; otherwise the folder of the executing assembly is used.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Windows;
using dramevel.nw.nwbc.urlhandler.DesktopAgent;
using dramevel.nw.nwbc.urlhandler.UI;
using dramevel.nw.nwbc.urlhandler.Util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.urlhandler.Implementation
{
    public enum HandlerType
    {
        ExternalUrl,
        Shortcut
    }

    /// <summary>
    /// Base class for handlers for accessing SAP backends using SAP shortcuts or external URLs
    /// </summary>
    public class BaseHandler
    {
        /// <summary>
        /// Set by each subclass; it filters which installed clients count, since shortcuts need
        /// major version 5 or higher.
        /// </summary>
        protected HandlerType Type;

        protected DesktopAgentHandler DesktopAgent;

        public BaseHandler()
        {
            DesktopAgent = new DesktopAgentHandler();
            DesktopAgent.Start();
        }

        public virtual void Start()
        {
            DesktopAgent.Close();
        }

        protected static void OpenSelectionWindow(string argument, HandlerType type)
        {
            var list = InstalledClient.GetInstalledClients(type);

            // With zero or one matching client, the launch uses this assembly's own folder, not
            // the folder of a listed client.
            if (list.Count > 1)
            {
                ShowSelectionWindow(argument, type);
            }
            else
            {
                string path = Assembly.GetExecutingAssembly().Location;
                string directory = Directory.GetParent(path).FullName;
                StartNewClient(argument, directory);
            }
        }

        /// <summary>
        /// The WPF window lives in its own method: a runtime without WPF fails only when this one runs, not the
        /// other branches of the caller.
        /// </summary>
        private static void ShowSelectionWindow(string argument, HandlerType type)
        {
            var window = new SelectClientWindow(type);
            // The client is launched only if the user picked a folder; closing the window without
            // a choice launches nothing.
            window.Closed += (e, h) =>
            {
                if (window.InstallationFolder != null)
                {
                    StartNewClient(argument, window.InstallationFolder);
                }
            };

            var app = new Application();

            window.Show();
            // Run blocks until the window closes, so the launch in the Closed handler happens
            // before this method returns.
            app.Run(window);
        }

        protected static void StartNewClient(string argument, string folder)
        {
            using (new Footprint(null, "argument=", argument, " folder=", folder))
            {
                string parameters = "";

                // The argument is passed on as is, so the caller must quote it.
                parameters += argument;

                string filename = Path.Combine(folder, "NWBC.exe");
                using (new Footprint("Starting process: ", filename, " ", parameters))
                {
                    var startInfo = new ProcessStartInfo(filename, parameters)
                    {
                        WorkingDirectory = folder, UseShellExecute = false
                    };
                    // With UseShellExecute false, the executable in the chosen folder is started
                    // directly, with that folder as its working directory.
                    Process.Start(startInfo);
                }
            }
        }
    }
}
