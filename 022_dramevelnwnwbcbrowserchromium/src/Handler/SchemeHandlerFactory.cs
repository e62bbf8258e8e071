/*
 * Picks a LocalResourceHandler for "res" URLs naming nwbc.exe and for http(s) URLs naming
 * sapbc-external.js, and returns null for every other request.
 */
using CefSharp;
using CefSharp.Enums;

namespace dramevel.nw.nwbc.browser.chromium.Handler
{
  internal class SchemeHandlerFactory : ISchemeHandlerFactory
  {
    public const string ResScheme = "res";
    public const string HttpScheme = "http";
    public const string HttpsScheme = "https";

    public IResourceHandler Create(IBrowser browser, IFrame frame, string schemeName, IRequest request)
    {
      if (schemeName == ResScheme && request.Url.Contains("nwbc.exe"))
      {
        return new LocalResourceHandler();
      }

      // Contains rather than equality, so both "http" and "https" schemes match here.
      if (schemeName.Contains(HttpScheme) && request.Url.Contains("sapbc-external.js"))
      {
        return new LocalResourceHandler();
      }
      
      return null;
    }
  }
}
