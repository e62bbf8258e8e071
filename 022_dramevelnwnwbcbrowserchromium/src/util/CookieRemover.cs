using CefSharp;

namespace dramevel.nw.nwbc.browser.chromium.util
{
    /// <summary>Visits the browser's cookies and deletes the session cookies (those without an expiry date).</summary>
    internal class CookieRemover : ICookieVisitor
    {
        public bool Visit(Cookie cookie, int count, int total, ref bool deleteCookie)
        {
            deleteCookie = !cookie.Expires.HasValue;
            return true;
        }

        public void Dispose()
        {
        }
    }
}
