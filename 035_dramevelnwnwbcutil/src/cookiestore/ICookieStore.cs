namespace dramevel.nw.nwbc.util.cookiestore
{
    using System;
    using System.Collections.Generic;
    using System.Net;

    /// <summary>The cookies of one connection (store id).</summary>
    public interface ICookieStore
    {
        /// <summary>Adds or replaces a cookie set by <paramref name="url"/>; an expired cookie removes the stored one.</summary>
        void Add(Uri url, Cookie cookie, string responseHeader);
    }

    /// <summary>Access to a store's contents for the program's own use.</summary>
    public interface ICookieStoreInternal
    {
        /// <summary>The store with the given id, if this is it; else null.</summary>
        ICookieStore GetCookieStore(string id);

        /// <summary>The cookies to send to <paramref name="url"/>; null when the store is disabled.</summary>
        List<ICookieData> GetCookieDatasForUrl(Uri url);
    }

    /// <summary>One stored cookie.</summary>
    public interface ICookieData
    {
        /// <summary>The cookie as it goes into a Cookie request header: name=value.</summary>
        string CookieHeader { get; }
    }
}
