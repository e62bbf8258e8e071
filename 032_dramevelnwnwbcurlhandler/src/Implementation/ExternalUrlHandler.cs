using System;
using System.Text;
using dramevel.nw.nwbc.urlhandler.DesktopAgent;
using dramevel.nw.nwbc.urlhandler.Util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.remoting.implementation;

namespace dramevel.nw.nwbc.urlhandler.Implementation
{
    /// <summary>
    /// Class which takes a commandline arg "sap-nwbc://" as an external Url to start a SAP connection.
    /// </summary>
    public class ExternalUrlHandler : BaseHandler
    {
        private readonly SapNwbcUrl _sapNwbcUrl;

        public ExternalUrlHandler(SapNwbcUrl sapNwbcUrl)
        {
            _sapNwbcUrl = sapNwbcUrl;
            Type = HandlerType.ExternalUrl;
        }

        public override void Start()
        {
            using (new Footprint())
            {
                // check if NWBC instance is running
                int instanceCount = DesktopAgent.GetNwbcInstanceCount();
                Log.Verbose("Get instance count of running NWBCs => " + instanceCount);
                Log.Verbose("Connection data for SAP NWBC URL: " + _sapNwbcUrl + "; " + _sapNwbcUrl.AbapClient +
                            "; " + _sapNwbcUrl.User  + "; " + _sapNwbcUrl.Language);

                /*
                 * Even if there is a running NWBC instance: Before opening a complete new NWBC process
                 * check if there is already an open NWBC connection with the same SID and client, user, msa for the URL.
                 * If there is, open a new tab in this NWBC with the login page for the URL.
                 */
                IntPtr wndHandle = IntPtr.Zero;
                bool openNewNwbcProcess = true;
                if (instanceCount > 0)
                {
                    String serviceId = null;
                    String systemId = null;
                    String name = null;

                    if (DesktopAgent.GetConnectionByUrl(_sapNwbcUrl.CompleteUrl, ref serviceId, ref systemId, ref name)
                        && DesktopAgent.CheckSameConnection(serviceId, systemId, name, _sapNwbcUrl.AbapClient, _sapNwbcUrl.User,
                                                            _sapNwbcUrl.Language, ref wndHandle))
                    {
                        openNewNwbcProcess = false;
                        Log.Verbose("The external startup URL will be opened in a new tab of NWBC with the window handle " + wndHandle);
                        DesktopAgent.HandleShortcut(wndHandle, _sapNwbcUrl.CompleteUrl, ArgumentType.ExternalUrl);
                    }
                }

                if (openNewNwbcProcess)
                {
                    Log.Verbose("No suitable NWBC process found (or desktop agent inactive). Open external startup URL in a new NWBC process");
                    OpenSelectionWindow(QuoteArgument(_sapNwbcUrl.CompleteUrl), Type);
                }

                // send the ping to the NwbcDesktopAgent
                DesktopAgent.Close();
            }
        }

        private static string QuoteArgument(string value)
        {
            var sb = new StringBuilder("\"");
            int backslashes = 0;
            foreach (char c in value)
            {
                if (c == '\\')
                {
                    backslashes++;
                    continue;
                }
                sb.Append('\\', c == '"' ? backslashes * 2 + 1 : backslashes);
                backslashes = 0;
                sb.Append(c);
            }
            sb.Append('\\', backslashes * 2);
            sb.Append('"');
            return sb.ToString();
        }
    }
}
