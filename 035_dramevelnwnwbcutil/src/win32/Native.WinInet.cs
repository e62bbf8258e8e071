namespace dramevel.nw.nwbc.util.win32
{
    using System.Runtime.InteropServices;

    public static partial class Native
    {
        /// <summary>Puts a cookie ("name=value; path=...") into the IE engine's cookie jar for the url.</summary>
        [DllImport("wininet.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool InternetSetCookie(string url, string cookieName, string cookieData);
    }
}
