using System;
using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.nwbcruntime.core;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.httpruntime.core
{
    /// <summary>The runtime of the HTTP systems (ABAP, portal, Fiori) of the landscape.</summary>
    public class HttpRuntime : Runtime
    {
        public static readonly HttpRuntime INSTANCE = new HttpRuntime();

        private List<Connection> _connections;

        private HttpRuntime()
        {
            // Follows the services the user adds to and deletes from the landscape (the logon pad), as the GUI runtime does.
            NwbcConfiguration.Instance.ServiceAdded += EvServiceAdded;
            NwbcConfiguration.Instance.ServiceDeleted += EvServiceDeleted;
        }

        /// <summary>An added HTTP or Fiori service gets its connection (once).</summary>
        private void EvServiceAdded(LandscapeService service)
        {
            if (IsHttpService(service) && Connections.All(c => c.LandscapeService?.GUID != service.GUID))
            {
                _connections.Add(NwbcConnection.Create(this, service));
            }
        }

        /// <summary>The connection of a deleted service goes, unless it is logged on.</summary>
        private void EvServiceDeleted(ConfigurationObject configurationObject)
        {
            _connections?.RemoveAll(c => c.LandscapeService == configurationObject && c.Status.State != ConnectionState.Online);
        }

        private static bool IsHttpService(LandscapeService service) =>
            service is LandscapeServiceFiori || (service is LandscapeServiceNwbc && service.ServiceType == LandscapeServiceType.NWBC);

        /// <summary>Whether menus show the technical names of their entries next to the texts.</summary>
        public static bool ShowTechnicalNames { get; set; }

        /// <summary>The host's callbacks; a logon asks it for its logon screen.</summary>
        public IUiCallback UiCallback { get; set; }

        /// <summary>Downloads the XML documents of the back end's services (the shell's download window); null: plain requests.</summary>
        public WebUtil.IXmlDownloader XmlDownloader { get; set; }

        public override string Name => "HttpRuntime";

        public override List<Connection> Connections => _connections ?? (_connections = LoadConnections());

        public override List<Connection> LoadConnections()
        {
            using (new Footprint())
            {
                var connections = new List<Connection>();
                foreach (LandscapeService service in Landscape.Instance.Services)
                {
                    if (IsHttpService(service))
                    {
                        connections.Add(NwbcConnection.Create(this, service));
                    }
                }

                Log.Verbose("It was loaded: " + connections.Count + " connections");
                return connections;
            }
        }

        /// <summary>Builds the connections from the landscape again; connections that are logged on stay.</summary>
        public void Reload()
        {
            List<Connection> online = _connections?.Where(c => c.Status.State == ConnectionState.Online).ToList() ?? new List<Connection>();
            _connections = LoadConnections()
                .Where(c => online.All(o => o.LandscapeService?.GUID != c.LandscapeService?.GUID))
                .Concat(online)
                .ToList();
        }

        /// <summary>The HTTP connection whose URL the given URL starts with (the longest such URL).</summary>
        public Connection FindSubConnectionByUrl(string url)
        {
            if (!url.IsSet())
            {
                return null;
            }

            return Connections.Where(c => c.Url.IsSet() && url.StartsWith(c.Url.TrimEnd('/'), StringComparison.OrdinalIgnoreCase))
                .OrderByDescending(c => c.Url.Length)
                .FirstOrDefault();
        }
    }
}
