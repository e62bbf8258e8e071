using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using dramevel.nw.nwbc.browser.chromium.util;
using CefSharp;
using CefSharp.Enums;
using dramevel.nw.nwbc.browser.chromium.Filters;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.model.api.runtime;
using WindowExternalAbstract = dramevel.nw.nwbc.runtime.implementation.WindowExternalAbstract;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;

namespace dramevel.nw.nwbc.browser.chromium.Handler
{
  /// <summary>
  ///   Implement this interface to handle rasource requestes
  /// </summary>
  public class ResourceRequestHandler : IResourceRequestHandler
  {
    /// <summary>
    ///   This header field will be used to tag requests created through NWBC. It should be ignored in the infrastructure to restore the original request.
    /// </summary>
    public static string PostRequestHeader = "sapbc-post-request";

    /// <summary>
    ///   This parameter decides which javascript functions can be used to access the window.external object
    /// </summary>
    public const string ExternalJsFilename = "sapbc-external.js";

    /// <summary>
    ///   An array of requests with its identifiers and the corresponding error text
    /// </summary>
    private readonly Dictionary<string, string> _blockedUrls = new Dictionary<string, string>();

    /// <summary>
    /// Raised before a resource is loaded to decide if the request is blocked.
    /// </summary>
    public Func<IRequest, bool, BeforeResourceLoadResult> BeforeResourceLoaded;

    public ICookieAccessFilter GetCookieAccessFilter(
      IWebBrowser chromiumWebBrowser,
      IBrowser browser,
      IFrame frame,
      IRequest request)
    {
      // Null means no per-request cookie filtering, so cookies are sent and stored by default.
      return null;
    }

    /// <summary>
    ///   Called before an resource request is loaded
    /// </summary>
    /// <param name="chromiumWebBrowser">the ChromiumWebBrowser control that embeds the browser</param>
    /// <param name="browser">the browser object</param>
    /// <param name="frame">the frame for this callback</param>
    /// <param name="request">the request object</param>
    /// <param name="callback">callback object used for asynchronous continuation</param>
    /// <returns>Cancel if the resource is blocked, otherwise Continue</returns>
    public CefReturnValue OnBeforeResourceLoad(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IRequestCallback callback)
    {
      Settings.WriteAdvancedVerboseTrace("OnBeforeResourceLoad: Url = " + request.Url + " Method = " + request.Method);
      
      // Headers are adjusted on every request, including ones blocked below.
      AdjustRequestHeaders(request);
      
      // Cookie and post-body tracing runs only for main-frame requests and only with advanced
      // trace on.
      if (Settings.AdvancedTraceActivated && request.ResourceType == ResourceType.MainFrame)
      {
        CookieSynchronizer.Instance.TraceCookies(request.Url);

        if (request.PostData != null && request.PostData.Elements.Count > 0)
        {
          // Only the first post data element is traced, decoded as UTF-8.
          string postBody = System.Text.Encoding.UTF8.GetString(request.PostData.Elements[0].Bytes, 0, request.PostData.Elements[0].Bytes.Length);
          Settings.WriteAdvancedVerboseTrace("Postbody: " + postBody);
        }
      }
      
      
      // Blocking is checked only while the frame is valid; otherwise the request continues
      // unchecked.
      if (BeforeResourceLoaded != null && frame.IsValid)
      {
        var result = BeforeResourceLoaded(request, frame.IsMain);
        if (result.IsBlocked)
        {
          // A main-frame block without a message falls through and loads normally.
          if (result.BlockedType == ResourceBlockedType.MainFrameBlocked && result.Message.IsSet())
          {
            // The request is not cancelled. It continues, and GetResourceResponseFilter replaces
            // the body with the stored message. A URL already in the map also continues and gets
            // that same filter.
            if (_blockedUrls != null && !_blockedUrls.ContainsKey(request.Url))
            {
              _blockedUrls.Add(request.Url, result.Message);
              // Block main frame request and send error message
              callback.Dispose();
              // Continue lets the response arrive so its body can be swapped for the error text.
              return CefReturnValue.Continue;
            }
          }
          else if (result.BlockedType == ResourceBlockedType.ResourceBlocked)
          {
            // Without the the need to apply a 1*1 pixel image when resouce blocking is active 
            // because Cef adds an block page when the content of the request is a picture or a css file
            Log<Ambits.Chrome>.Verbose("Block loading of " + request.Url +
                                       " due to admin restrictions and the existing whitelist");
            // The callback is disposed on every exit because the return value decides
            // synchronously.
            callback.Dispose();
            return CefReturnValue.Cancel;
          }
        }
      }

      callback.Dispose();
      return CefReturnValue.Continue;
    }

    public IResourceHandler GetResourceHandler(IWebBrowser browserControl, IBrowser browser, IFrame frame, IRequest request)
    {
      // The "res:" prefix with nwbc.exe and the bridge script name decide local serving.
      // SchemeHandlerFactory.Create matches the same way, so keep the two in step.
      if (request.Url.StartsWith("res:") && request.Url.Contains("nwbc.exe"))
      {
        return new LocalResourceHandler();
      }

      // The "http" prefix also matches https.
      if (request.Url.StartsWith("http") && request.Url.Contains(ExternalJsFilename))
      {
        return new LocalResourceHandler();
      }

      return null;
    }

    public void OnResourceRedirect(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response, ref string newUrl)
    {
      Settings.WriteAdvancedVerboseTrace("OnResourceRedirect: RequestUrl = " + request.Url + " Method = " + request.Method + " RedirectUrl = " + newUrl);
      
      // Cookies set on a redirect response are synced too, against the original request URL.
      if (IsBcPostRequest(request))
      {
        Log<Ambits.Chrome>.Verbose("OnResourceResponse: This request is marked as created by BC via frame.LoadRequest");
        SyncCookies(request.Url, response);
      }
    }

    public bool OnResourceResponse(
      IWebBrowser chromiumWebBrowser,
      IBrowser browser,
      IFrame frame,
      IRequest request,
      IResponse response)
    {
      Settings.WriteAdvancedVerboseTrace("OnResourceResponse: RequestUrl = " + request.Url +" Method = " + request.Method + " ResponseStatusCode = " + response.StatusCode);
      
      if (IsBcPostRequest(request))
      {
        Log<Ambits.Chrome>.Verbose("OnResourceResponse: This request is marked as created by BC via frame.LoadRequest");
        SyncCookies(request.Url, response);
      }

      // Header tracing runs only for valid main frames with advanced trace on.
      if (Settings.AdvancedTraceActivated && frame.IsValid && frame.IsMain)
      {
        string httpHeaders = "";

        foreach (string header in request.Headers.Keys)
        {
          string value = request.Headers[header];
          
          // All Set-Cookie values arrive joined in one entry; splitting on commas gives one trace
          // line per segment.
          if (header == "set-cookie")
          {
            // The Http-header value on the Chromium OnResourceResponse method contain a list of all set-cookie header with the separator :: .. this breaks the layout
            string[] cookieArr = value.Split(',');
            foreach (var cookieSeg in cookieArr)
            {
              httpHeaders += header + ": " + cookieSeg + "\r\n";
            }
          }
          else
          {
            httpHeaders += header + ": " + value + "\r\n";
          }  
        }

        Settings.WriteAdvancedVerboseTrace("OnResourceResponse: Request-Headers = " + httpHeaders);

        httpHeaders = "";
        
        foreach (string header in response.ResponseHeaders.Keys)
        {
          string value = response.ResponseHeaders[header];

          if (header == "set-cookie")
          {
            // The Http-header value on the Chromium OnResourceResponse method contain a list of all set-cookie header with the separator :: .. this breaks the layout
            string[] cookieArr = value.Split(',');
            foreach (var cookieSeg in cookieArr)
            {
              httpHeaders += header + ": " + cookieSeg + "\r\n";
            }
          }
          else
          {
            httpHeaders += header + ": " + value + "\r\n";
          }
        }

        Settings.WriteAdvancedVerboseTrace("OnResourceResponse: Response-Headers = " + httpHeaders);
      }
      
      return false;
    }

    /// <summary>
    /// To override the response data, return a value from this method with its read method overridden.
    /// The resource response headers cannot be modified in this callback.
    /// </summary>
    /// <param name="chromiumWebBrowser">the ChromiumWebBrowser control that embeds the browser</param>
    /// <param name="browser">the browser object</param>
    /// <param name="frame"> the frame for this callback</param>
    /// <param name="request">request object</param>
    /// <param name="response">response object</param>
    public IResponseFilter GetResourceResponseFilter(
      IWebBrowser chromiumWebBrowser,
      IBrowser browser,
      IFrame frame,
      IRequest request,
      IResponse response)
    {

      // Developer-tools responses are never filtered, not even when blocked.
      if (request.Url.Contains(Settings.DevTools))
      {
        // return null and do not manipulate the response from the request of the developer tools
        return null;
      }
      
      // Entries stay in the map, so every later load of a blocked URL also gets the error text as
      // its body.
      if (_blockedUrls.ContainsKey(request.Url))
      {
        return new BlockedResponseFilter(_blockedUrls[request.Url]);
      }

      // The bridge script is injected only when Win32 COM support is enabled in the Chromium
      // settings.
      bool supportWin32 = NwbcConfiguration.Instance.GetChromiumSettingsValue<bool>(CfgEnums.SUPPORT_WIN32COM);
      if (supportWin32)
      {
        if (request.ResourceType == ResourceType.MainFrame || request.ResourceType == ResourceType.SubFrame)
        {
          // Only HTML documents are injected, and only in the main frame or a subframe that
          // IsMainOrSameOriginSubFrame allows.
          if (response.MimeType.Contains("text/html") && IsMainOrSameOriginSubFrame(browser, frame, request))
          {
            var externalWin = BeforeInjectExternal(); 
            // Nothing is injected without a window external object and a session.
            if (externalWin?.Session != null)
            {
              string sessionId = externalWin.Session.Id.ToString();
              string filename = ExternalJsFilename;
              
              // Session id and connection type are Base64-encoded into the script URL's query. The
              // URL still contains the script file name, so GetResourceHandler serves it locally.
              URLTools.AppendToUrl("sid=", ConvertUtils.Base64Encode(sessionId), ref filename);
              URLTools.AppendToUrl("type=", ConvertUtils.Base64Encode(externalWin.Session.Connection.Type.ToString()), ref filename);

              // CSP: Content-Security-Policy: script-src 'nonce-EDNnf03nceIOfn39fn3e9h3sdfa' 'unsafe-inline';
              string nonce = "";

              string csp = response.ResponseHeaders["Content-Security-Policy"];
              // The page's CSP nonce is reused for the injected inline script. For example,
              // "script-src 'nonce-abc123'" gives "nonce-abc123" up to the next quote, and
              // "abc123" after removing the six-character prefix.
              if (csp.IsSet() && csp.Contains("nonce-"))
              {
                var nonceStart = csp.IndexOf("nonce-", StringComparison.Ordinal);
                if (nonceStart >= 0)
                {
                  var nonceEnd = csp.IndexOf("'", nonceStart, StringComparison.Ordinal);

                  nonce = csp.Substring(nonceStart, nonceEnd - nonceStart);
                  nonce = nonce.Remove(0, 6); // Remove "nonce-" => only set the value
                }
              }

              // The response charset is passed to the filter together with the script URL and
              // nonce.
              string charset = CharsetHelper.GetCharsetFromResponseHeader(response.ResponseHeaders);
              
              Log<Ambits.Chrome>.Verbose("Inject inline javascript into main document to load chromium window external proxy dynamically.");
              return new InjectInlineScriptResponseFilter(filename, nonce, charset);
            }
          }
        }
      }

      // Other responses will be processed without additional filtering
      return null;
    }

    public void OnResourceLoadComplete(
      IWebBrowser chromiumWebBrowser,
      IBrowser browser,
      IFrame frame,
      IRequest request,
      IResponse response,
      UrlRequestStatus status,
      long receivedContentLength)
    {
      Settings.WriteAdvancedVerboseTrace("OnResourceLoadComplete: RequestUrl = " + request.Url +" Method = " + request.Method + " ResponseStatusCode = " + response.StatusCode + " UrlRequestStatus = " + status + " ContentLength = " + receivedContentLength);

      var cookies = response.ResponseHeaders["set-cookie"];

      Settings.WriteAdvancedVerboseTrace("OnResourceLoadComplete: response-headers['set-cookie'] = " + cookies);
    }

    public bool OnProtocolExecution(
      IWebBrowser chromiumWebBrowser,
      IBrowser browser,
      IFrame frame,
      IRequest request)
    {
      // Identify mailto or tel links which is used in many applications to open the mail client
      if (request.Url.StartsWith("mailto:") || request.Url.StartsWith("tel:"))
      {
        /*Stop request => OnLoadError will not be called*/
        browser.StopLoad();
        // True marks the external protocol as handled here, and load is stopped first so no load
        // error follows.
        return true;
      }

      return false;
    }

    private void AdjustRequestHeaders(IRequest request)
    {
      NameValueCollection headers = request.Headers;
      
      string userAgent = headers["User-Agent"];
      // For example, "Mozilla/5.0 (Windows NT 10.0; Win64)" becomes "Mozilla/5.0 (SAP
      // NetWeaverBusinessClient; Windows NT 10.0; Win64)".
      if (userAgent.Contains("(Windows"))
      {
        userAgent = userAgent.Replace("(Windows", "(SAP NetWeaverBusinessClient; Windows");
      }

      // This check stops the tag being added twice. A user agent without "(Windows" gets the tag
      // appended at the end.
      if (!userAgent.Contains("SAP NetWeaverBusinessClient"))
      {
        userAgent += " SAP NetWeaverBusinessClient";
      }
      
      // The user agent is used for all requests through the application
      headers["User-Agent"] = userAgent;  
      Settings.WriteAdvancedVerboseTrace("AdjustRequestHeaders: User-Agent = " + userAgent);
      
      // The 'Accept-Language' header is used to determine what language should be used when performing requests (to js)
      string language = headers["Accept-Language"];

      // An existing Accept-Language is kept; only a missing or empty one is set from the current
      // culture name, e.g. "de-DE".
      if (!language.IsSet())
      {
        var currentCulture = System.Globalization.CultureInfo.CurrentCulture;
        headers["Accept-Language"] = currentCulture.Name;
        Settings.WriteAdvancedVerboseTrace("AdjustRequestHeaders: Accept-Language = " + currentCulture.Name);
      }
      
      var cookieHeader = headers["Cookie"];
      Settings.WriteAdvancedVerboseTrace("AdjustRequestHeaders: Cookie = " + cookieHeader);

      // The cookie header of a request created by frame.LoadRequest is substituted from the BC cookie store
      if (IsBcPostRequest(request))
      {
        Log<Ambits.Chrome>.Verbose("AdjustRequestHeaders: This request is marked as a post request from BC and no cookie is set. Try to add cookies from the global cookie store");

        string cleanCookieString = CookieSynchronizer.Instance.GetCookieRequestString(request.Url);
        // An empty result from the store leaves the request's own Cookie header in place.
        if (cleanCookieString.IsSet())
        {
          headers["Cookie"] = cleanCookieString;
        }
          
        Settings.WriteAdvancedVerboseTrace("AdjustRequestHeaders: Sync cookies from global cookie store. Cookie = " + cleanCookieString);
      }
      
      // The collection is written back so the edits reach the request.
      request.Headers = headers;
    }

    /// <summary>
    /// Decide if the javascript should be injected because its from the main or a sub frame
    /// </summary>
    /// <param name="browser"></param>
    /// <param name="frame"></param>
    /// <param name="request"></param>
    private bool IsMainOrSameOriginSubFrame(IBrowser browser, IFrame frame, IRequest request)
    {
      if (frame.IsMain)
      {
        return true;
      }
      
      // A subframe qualifies only when cross-origin external is activated and its URL passes the
      // same-origin check against the main frame. Every other case returns false.
      if (browser.MainFrame.Identifier != frame.Identifier && request.Url.IsSet())
      {
        bool supportCrossOriginExternal = NwbcConfiguration.Instance.GetChromiumSettingsValue<bool>(CfgEnums.SECURITY_CROSSORIGINEXTACTIVATED);
        if (supportCrossOriginExternal)
        {
          int origin = 2; // Std. behavior into same origin check => Scheme, Domain, SpecialSubdomain, Subdomain
        
          // Check to prevent cross domain script execution.
          bool isSecureOrigin = SecuritySettings.IsSameOrigin(browser.MainFrame.Url, request.Url, origin);
          if (!isSecureOrigin)
          {
            Log<Ambits.Chrome>.Verbose("Cross-Origin frame: sub frame with url = " + request.Url + " is not allowed to inject window.external");
          }
          return isSecureOrigin;
        }
      }
      
      return false;
    } 

    /// <summary>
    /// If the response from CEF contains 'Set-Cookies' it is neccessary to extract them to sync the BC cookie store.
    /// </summary>
    /// <param name="requestUrl"></param>
    /// <param name="response"></param>
    private void SyncCookies(string requestUrl, IResponse response)
    {
      var cookies = response.ResponseHeaders["set-cookie"];
      // Without a Set-Cookie header nothing is synced.
      if (cookies != null)
      {
        var cookieList = CookieSynchronizer.GetCookiesList(cookies);
        Log<Ambits.Chrome>.Verbose("The response contains cookies. We need to parse and add them to the Chromium + BC cookie store");
        foreach (var cookie in cookieList)
        {
          // Each cookie is stored against the request URL, not against a redirect target.
          CookieSynchronizer.Instance.SetCookie(requestUrl, cookie);
        }
      }
      else
      {
        Log<Ambits.Chrome>.Verbose("No cookies set in the response.");
      }
    }

    private bool IsBcPostRequest(IRequest request)
    {
      // The string Value is used to identify the requests that were made upon headless web control libreary in BC
      var headers = request.Headers;
      var headerValue = headers[PostRequestHeader];
      // Only the exact value "1" marks a request as created by the client.
      if (headerValue != null && headerValue == "1")
      {
        return true;
      }

      return false;
    }
    
    /// <summary>
    /// Raised to get an object to inject as window.external into each resource request.
    /// </summary>
    public Func<WindowExternalAbstract> BeforeInjectExternal;
  }
}
