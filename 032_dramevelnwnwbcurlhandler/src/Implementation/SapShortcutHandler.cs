using System;
using dramevel.nw.nwbc.urlhandler.DesktopAgent;
using dramevel.nw.nwbc.urlhandler.Util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.remoting.implementation;

namespace dramevel.nw.nwbc.urlhandler.Implementation
{
    /// <summary>
    /// Class which takes a file argument as the name of a shortcut entry to start a SAP connection.
    /// This is an ABAP based connection
    /// </summary>
    public class SapShortcutHandler : BaseHandler
    {
        private readonly SapShortcut _sapShortcut;

        public SapShortcutHandler(SapShortcut sapShortcut)
        {
            _sapShortcut = sapShortcut;
            Type = HandlerType.Shortcut;
        }

        public override void Start()
        {
            using (new Footprint())
            {
                // check if NWBC instance is running
                int instanceCount = DesktopAgent.GetNwbcInstanceCount();
                Log.Verbose("Get instance count of running NWBCs => " + instanceCount);
                Log.Verbose("Connection data for SAP Shortcut: " + _sapShortcut.SystemId + "; " + _sapShortcut.Client + "; " + _sapShortcut.User  + "; " + _sapShortcut.Language);

                /*
                 * Even if there is a running NWBC instance: Before opening a complete new NWBC process
                 * check if there is already an open NWBC connection with the same SID and client, user, desc and msa.
                 * If there is, open a new tab in this NWBC with the login page for example for the given shortcut.
                 */
                IntPtr wndHandle = IntPtr.Zero;
                if (instanceCount > 0 && DesktopAgent.CheckSameConnection("", _sapShortcut.SystemId, _sapShortcut.Description, _sapShortcut.Client, _sapShortcut.User, _sapShortcut.Language, ref wndHandle))
                {
                    Log.Verbose("The SAP shortcut will be opened in a new tab of NWBC with the window handle " + wndHandle);
                    DesktopAgent.HandleShortcut(wndHandle, _sapShortcut.Path, ArgumentType.SapShortcutFile);
                }
                else
                { // open a complete new NWBC
                    Log.Verbose("No suitable NWBC process found (or desktop agent inactive). Open SAP shortcut in a new NWBC process");
                    OpenSelectionWindow(CommandLine.SAPSHORTCUT_ARG + "\"" + CommandLine.SapShortcut.Path + "\"", Type);
                }

                // send the ping to the NwbcDesktopAgent
                DesktopAgent.Close();
            }
        }
    }
}
