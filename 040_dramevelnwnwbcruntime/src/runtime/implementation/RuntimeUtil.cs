using System.Collections.Generic;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.runtime;

namespace dramevel.nw.nwbc.runtime.implementation
{
    /// <summary>URL helpers of the runtime.</summary>
    public static class RuntimeUtil
    {
        /// <summary>Appends query text ("name=value", possibly several) to a URL; the fragment stays at the end.</summary>
        public static void AddUrlParameter(ref string url, string parameter) => BaseUrlUtil.AddUrlParameter(ref url, parameter);

        /// <summary>Sets a query parameter of a URL (replaces its value, or appends it).</summary>
        public static void AddOrReplaceUrlParameter(ref string url, string name, string value) =>
            BaseUrlUtil.AddOrReplaceUrlParameter(ref url, name, value);
    }

    /// <summary>
    /// The runtime of the user's own (persona) work centres. This version has none: it holds no connections, so no
    /// connection belongs to it.
    /// </summary>
    public class CustomWorkcenters : Runtime
    {
        public static readonly CustomWorkcenters INSTANCE = new CustomWorkcenters();

        private CustomWorkcenters()
        {
        }

        public override string Name => "CustomWorkcenters";

        public override List<Connection> Connections { get; } = new List<Connection>();

        public override List<Connection> LoadConnections() => Connections;
    }
}
