using System.Collections;
using System.Collections.Generic;

namespace dramevel.nw.nwbc.model.api.runtime.search
{
    /// <summary>A piece of the text of a search hit: the part the query matched is highlighted.</summary>
    public class Text
    {
        public Text(string value, bool isHighlighted)
        {
            Value = value;
            IsHighlighted = isHighlighted;
        }

        public string Value { get; }

        public bool IsHighlighted { get; }

        public override string ToString() => IsHighlighted ? "[" + Value + "]" : Value;
    }

    /// <summary>
    /// A search hit: the node (or link) found and its display name cut into the pieces the query matched and the
    /// rest. Hits sort by priority, then secondary priority.
    /// </summary>
    public class Match : IEnumerable<Text>
    {
        public int _priority;
        public int _secondaryPriority;
        private readonly List<Text> _texts = new List<Text>();

        public Match(Node navigationNodeOrLink, int priority, int secondaryPriority)
        {
            NavigationNodeOrLink = navigationNodeOrLink;
            _priority = priority;
            _secondaryPriority = secondaryPriority;
        }

        public Node NavigationNodeOrLink { get; }

        /// <summary>
        /// The hit of <paramref name="query"/> in the node's display name (case-insensitive, every occurrence
        /// highlighted), or null when the name does not contain it.
        /// </summary>
        public static Match Find(Node node, string query, int priority)
        {
            string name = node.DisplayName ?? "";
            if (string.IsNullOrEmpty(query) || name.IndexOf(query, System.StringComparison.OrdinalIgnoreCase) < 0)
            {
                return null;
            }
            var match = new Match(node, priority, name.Length);
            int start = 0;
            int at;
            while ((at = name.IndexOf(query, start, System.StringComparison.OrdinalIgnoreCase)) >= 0)
            {
                if (at > start)
                {
                    match._texts.Add(new Text(name.Substring(start, at - start), false));
                }
                match._texts.Add(new Text(name.Substring(at, query.Length), true));
                start = at + query.Length;
            }
            if (start < name.Length)
            {
                match._texts.Add(new Text(name.Substring(start), false));
            }
            return match;
        }

        /// <summary>
        /// The hits of <paramref name="query"/> among the nodes and all nodes below them that open something (have a URL),
        /// each node once.
        /// </summary>
        public static List<Match> FindAll(IEnumerable<Node> nodes, string query, int priority)
        {
            var hits = new List<Match>();
            Collect(nodes, query, priority, hits, new HashSet<Node>());
            return hits;
        }

        private static void Collect(IEnumerable<Node> nodes, string query, int priority, List<Match> hits, HashSet<Node> seen)
        {
            foreach (Node node in nodes)
            {
                if (!seen.Add(node))
                {
                    continue;
                }
                Match match = node.Url == null ? null : Find(node, query, priority);
                if (match != null)
                {
                    hits.Add(match);
                }
                Collect(node.Children, query, priority, hits, seen);
            }
        }

        public IEnumerator<Text> GetEnumerator() => _texts.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
