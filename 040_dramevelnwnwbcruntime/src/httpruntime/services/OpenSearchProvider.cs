using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.httpruntime.services
{
    /// <summary>
    /// A search a page announces with an OpenSearch description: its name and the URL template a query is put into.
    /// It is known by the description's URL until <see cref="Resolve"/> has read the description.
    /// </summary>
    public class OpenSearchProvider
    {
        public OpenSearchProvider(string descriptionUrl, Connection connection, string nodeId)
        {
            DescriptionUrl = descriptionUrl;
            Connection = connection;
            NodeId = nodeId;
            DisplayName = ConvertUtils.CreateUriAndDotEscape(descriptionUrl)?.Host ?? descriptionUrl;
        }

        public string DescriptionUrl { get; }

        public Connection Connection { get; }

        public string NodeId { get; }

        public string DisplayName { get; private set; }

        /// <summary>The URL of the HTML results with {searchTerms} where the query goes; null before the description was read.</summary>
        public string UrlTemplate { get; private set; }

        public bool IsResolved => UrlTemplate != null;

        /// <summary>Reads the description: ShortName becomes the name, the Url element of type text/html the template.</summary>
        public void Resolve()
        {
            using (WebUtil.ResponseData response = WebUtil.SendHttpRequest(DescriptionUrl, Connection))
            {
                if (!response.IsSuccessful)
                {
                    throw new InvalidOperationException(DescriptionUrl + ": HTTP " + (int)response.StatusCode);
                }

                XElement root = XDocument.Parse(response.ContentString).Root;
                string name = root?.Elements().FirstOrDefault(e => e.Name.LocalName == "ShortName")?.Value;
                XElement url = root?.Elements().FirstOrDefault(e => e.Name.LocalName == "Url" && ((string)e.Attribute("type") ?? "text/html") == "text/html");
                UrlTemplate = (string)url?.Attribute("template") ?? throw new FormatException(DescriptionUrl + " names no text/html URL template");
                if (name.IsSet())
                {
                    DisplayName = name.Trim();
                }
            }
        }

        /// <summary>The URL that searches for the text.</summary>
        public string CreateSearchUrl(string searchText) =>
            UrlTemplate?.Replace("{searchTerms}", Uri.EscapeDataString(searchText ?? "")).Replace("{startPage?}", "").Replace("{count?}", "");

        public override string ToString() => DisplayName + " (" + DescriptionUrl + ")";
    }

    /// <summary>The search providers pages announced in this run, one per description URL.</summary>
    public static class DynamicOpenSearchProvider
    {
        private static readonly Dictionary<string, OpenSearchProvider> Providers = new Dictionary<string, OpenSearchProvider>(StringComparer.OrdinalIgnoreCase);

        public static OpenSearchProvider GetOrCreateOpenSearchProvider(string descriptionUrl, Connection connection, string nodeId)
        {
            lock (Providers)
            {
                if (!Providers.TryGetValue(descriptionUrl, out OpenSearchProvider provider))
                {
                    provider = new OpenSearchProvider(descriptionUrl, connection, nodeId);
                    Providers.Add(descriptionUrl, provider);
                }

                return provider;
            }
        }

        public static IList<OpenSearchProvider> GetProviders()
        {
            lock (Providers)
            {
                return Providers.Values.ToList();
            }
        }

        public static void Reset()
        {
            lock (Providers)
            {
                Providers.Clear();
            }
        }

        /// <summary>Reads the description of the provider in the background; a failure is logged.</summary>
        public static System.Threading.Tasks.Task ResolveInBackground(OpenSearchProvider provider) =>
            System.Threading.Tasks.Task.Run(() =>
            {
                try
                {
                    provider.Resolve();
                }
                catch (Exception e)
                {
                    Log.LogException(e, "Could not read the search provider " + provider.DescriptionUrl);
                }
            });
    }
}
