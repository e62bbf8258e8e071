namespace dramevel.nw.nwbc.util.cookiestore
{
    using System;

    /// <summary>
    /// The cookies a response of this process's browsers set are announced (the desktop agent hands them on to the
    /// other shell processes); cookies handed in by the agent go into the store without being announced again.
    /// </summary>
    public partial class CookieHandler
    {
        public class CookieAddedArgs : EventArgs
        {
            public CookieAddedArgs(string url, string cookieHeader)
            {
                Url = url;
                CookieHeader = cookieHeader;
            }

            public string Url { get; }

            /// <summary>The Set-Cookie header value the cookie came with.</summary>
            public string CookieHeader { get; }
        }

        public event EventHandler<CookieAddedArgs> CookieAdded;

        private void OnCookieAdded(string url, string cookieHeader)
        {
            CookieAdded?.Invoke(this, new CookieAddedArgs(url, cookieHeader));
        }
    }
}
