using System;

namespace dramevel.nw.nwbc.model.api.windowexternal
{
    /// <summary>
    /// The page-side session manager (DSM) of a page: the attribute key the page's server session is terminated with
    /// when the canvas closes. Setting another key tells the listeners.
    /// </summary>
    public class Dsm
    {
        private string _attributeKey;

        public event EventHandler<EventArgs> AttributeKeyChanged;

        /// <summary>The server path (below the start URL's host) of the handler that terminates the session.</summary>
        public string TerminatorURL { get; set; }

        public string AttributeKey
        {
            get => _attributeKey;
            set
            {
                if (_attributeKey != value)
                {
                    _attributeKey = value;
                    AttributeKeyChanged?.Invoke(this, EventArgs.Empty);
                }
            }
        }
    }
}
