using CefSharp;
using dramevel.nw.nwbc.browser.chromium.util;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;

namespace dramevel.nw.nwbc.browser.chromium.Handler
{
  /// <summary>
  ///   [en] Handles all kinds of actions that can be performed with an active request. [/en]
  /// </summary>
  public class RequestContextHandler : IRequestContextHandler
  {
    /// <summary>
    ///   Returns null so that the global cookie manager is used for the request context
    /// </summary>
    /// <returns>cookie manager</returns>
    public ICookieManager GetCookieManager()
    {
      // Null here is how CefSharp falls back to the global cookie manager, so this context shares
      // the cookies the rest of the client uses.
      return null;
    }

    /// <summary>
    /// Returning false leaves pluginPolicy unchanged, so Chromium's default plugin decision
    /// applies.
    /// </summary>
    public bool OnBeforePluginLoad(string mimeType, string url, bool isMainFrame, string topOriginUrl, WebPluginInfo pluginInfo, ref PluginPolicy pluginPolicy)
    {
      return false;
    }

    public void OnRequestContextInitialized(IRequestContext requestContext)
    {
      // Get preference intl.accept_languages
      object result = requestContext.GetPreference("intl.accept_languages");
    }

    public IResourceRequestHandler GetResourceRequestHandler(IBrowser browser, IFrame frame, IRequest request, 
                                                                  bool isNavigation, bool isDownload, string requestInitiator, 
                                                                  ref bool disableDefaultHandling)
    {
      // No context-level resource handler is supplied; per-request handling comes from
      // RequestHandler.GetResourceRequestHandler.
      return null;
    }
  }
}
