using System;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.httpruntime.navigation.portal
{
    /// <summary>One search a connection offers (shown in the speed bar's search menu).</summary>
    public abstract class SingleSearchService
    {
        protected SingleSearchService(Connection connection, string name)
        {
            Connection = connection;
            Name = name;
        }

        public Connection Connection { get; }

        public string Name { get; }

        public override string ToString() => Name + " (" + Connection?.Name + ")";
    }

    /// <summary>A search that runs in its own search window: triggering it hands the text to the window's host.</summary>
    public class StandaloneSearchService : SingleSearchService
    {
        public StandaloneSearchService(Connection connection, string name) : base(connection, name)
        {
        }

        /// <summary>Raised with the search text when the user starts the search.</summary>
        public event Action<StandaloneSearchService, string> SearchTriggered;

        public void TriggerSearch(string searchText)
        {
            SearchTriggered?.Invoke(this, searchText);
        }
    }

    /// <summary>
    /// A search that opens a result page of the back end in a canvas: its URL template takes the text for {searchTerms}
    /// (a template without it gets the text at its end); optional OpenSearch parameters are left empty.
    /// </summary>
    public class ClassicCanvasSearchService : SingleSearchService
    {
        public const string SEARCH_TERMS = "{searchTerms}";

        public ClassicCanvasSearchService(Connection connection, string name, string urlTemplate) : base(connection, name)
        {
            UrlTemplate = urlTemplate;
        }

        public string UrlTemplate { get; }

        /// <summary>The node of the result page for the text; null when the service has no URL.</summary>
        public Node GetSearchNode(string searchText)
        {
            if (string.IsNullOrEmpty(UrlTemplate))
            {
                return null;
            }
            string text = Uri.EscapeDataString(searchText);
            string url = UrlTemplate.Contains(SEARCH_TERMS) ? UrlTemplate.Replace(SEARCH_TERMS, text) : UrlTemplate + text;
            url = url.Replace("{startPage?}", "").Replace("{count?}", "");
            return new MutableNode(Connection, Name + ": " + searchText, "search:" + Name, url, CanvasAppType.HTML);
        }
    }
}
