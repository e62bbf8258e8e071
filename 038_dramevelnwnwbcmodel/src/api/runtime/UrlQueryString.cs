namespace dramevel.nw.nwbc.model.api.runtime
{
    /// <summary>
    /// The query of a url as form text (name=value&amp;..., without the leading '?'), as a navigation moves it into
    /// the POST body (<see cref="Postbody"/>).
    /// </summary>
    public class UrlQueryString
    {
        private readonly string _query;

        public UrlQueryString(string query)
        {
            _query = (query ?? "").TrimStart('?');
        }

        public override string ToString() => _query;

        public static implicit operator string(UrlQueryString query) => query?._query;
    }
}
