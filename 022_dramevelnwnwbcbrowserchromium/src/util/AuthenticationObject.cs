using CefSharp;

namespace dramevel.nw.nwbc.browser.chromium.util
{
    /// <summary>A pending basic authentication: CEF's callback and the event args the host fills in.</summary>
    internal class AuthenticationObject
    {
        public AuthenticationObject(IAuthCallback callback, BasicAuthenticationRequestedEventArgs basicAuthenticationRequestedEventArgs)
        {
            Callback = callback;
            BasicAuthenticationRequestedEventArgs = basicAuthenticationRequestedEventArgs;
        }

        public IAuthCallback Callback { get; }

        public BasicAuthenticationRequestedEventArgs BasicAuthenticationRequestedEventArgs { get; }
    }
}
