using System;
using dramevel.nw.nwbc.browser.chromium.Filters;
using dramevel.nw.nwbc.browser.chromium.util;
using CefSharp;
using dramevel.nw.nwbc.browser.chromium;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using System.Security.Cryptography.X509Certificates;
using dramevel.nw.nwbc.util;
using System.Security.Authentication;

namespace dramevel.nw.nwbc.browser.chromium.Handler
{
  /// <summary>
  ///   [en] Implement this interface to handle events related to browser requests. The methods of this class will be
  ///   called on the CEF IO thread unless otherwise indicated. [/en]
  /// </summary>
  public class RequestHandler : IRequestHandler
  {
    /// <summary>
    ///   This key will be used to identifiy the request that will be executed by Chrome from a web dynpro / Java application within the browser without beeing initiatet by the NWBC itself
    ///   For example: Dynpro navigation calls will be synchronized/caught in the Communication layer. These calls will be traced and used for the BeforeBrowse-Event to add additional data (also to the post body)
    ///   This kind of strategy is also used by the SapBcInterceptor.
    ///   On the other hand the Chromium portal is not using this Communication layer, it also do not call the Chromium.LoadRequest/Url methods, except the initial navigation request.
    /// 
    ///   Problem: AngularJs is a framework, which creates FORM elements at runtime, fills it with neccesary values and submits the form correctly.
    ///   The resulting request will not have any identifier which can be used for re-identification.
    /// </summary>
    public static string InterceptionPostParamKey = "sap-bc-post-param=";

    /// <summary>
    ///   Called before browser navigation. If the navigation is allowed return false, otherwise return true to cancel the navigation.
    /// </summary>
    public Func<IWebBrowser, IBrowser, IFrame, IRequest, bool, bool> BeforeBrowse;

    /// <summary>
    ///   Raised after cefsharp has detected an AuthCredentialNeeded request
    /// </summary>
    public Action<string, bool, string, int, string, string, IAuthCallback> AuthCredentialNeeded;

    /// <summary>
    ///   Raised after a navigation to external urls was detected
    /// </summary>
    public Action<string, BrowserNavigationMode> OpenLink;

    /// <summary>
    ///   Handler returned for resource requests
    /// </summary>
    public ResourceRequestHandler ResRequestHandler { get; set; }

    /// <summary>
    ///   Raised after the render process was terminated
    /// </summary>
    public Action RendererTerminated;

    /// <summary>
    ///   Raised on a certificate error. Return true to cancel the request.
    /// </summary>
    public Func<string, CefErrorCode, ISslInfo, bool> CertificateError;
    

    /// <summary>
    ///   Called before browser navigation. If the navigation is allowed return false,
    ///   otherwise return true to cancel the navigation.
    /// </summary>
    /// <param name="browserControl">the ChromiumWebBrowser control that embeds the browser</param>
    /// <param name="browser">the browser object</param>
    /// <param name="frame">the frame for this callback</param>
    /// <param name="request">request object of the resource request</param>
    /// <param name="userGesture">
    ///   true if the resource load is initiated by the user (e.g. clicking a link)
    ///   or false if it is initiated by other mechanisms (e.g. JavaScript, XMLHTTP
    ///   requests, downloads)
    /// </param>
    /// <param name="isRedirect">
    ///   true if the load is the result of a HTTP redirect; otherwise false
    /// </param>
    public bool OnBeforeBrowse(IWebBrowser browserControl, IBrowser browser, IFrame frame, IRequest request, bool userGesture, bool isRedirect)
    {
      // Without a BeforeBrowse subscriber the mailto/tel and post-param checks are skipped as
      // well, and every navigation is allowed.
      if (BeforeBrowse != null)
      {
        // Identify mailto or tel links which is used in many applications to open the mail client
        // because this is a native url scheme and no http request we can directly open it through the OS
        if (request.Url.StartsWith("mailto:") || request.Url.StartsWith("tel:"))
        {
          // These checks run before BeforeBrowse, so the host never sees mailto: or tel: URLs.
          Log<Ambits.Chrome>.Verbose("OnBeforeBrowse detected navigation to native url scheme which should handled by OS directly => " + request.Url);
          /* Start native MAIL client */
          SystemUtil.StartProcessWithoutExceptions(request.Url);
          /*Cancel request*/
          return true;
        }
      
        // Web dynpro handles BeforeNavigation events in the JavaScript layer, check test results of CBDBG390
        if (request.Url.Contains(InterceptionPostParamKey + "true"))
        {
          // Only the exact text "sap-bc-post-param=true" cancels; the same key with any other
          // value falls through to BeforeBrowse.
          Log<Ambits.Chrome>.Verbose("OnBeforeBrowse detected navigation to url with post interceptor param. Request is cancelled because post request was sent in parallel");
          // Cancel the request. The request was done parallel to the sapbc-post-param. Browser could be SapBcBrowser or SapBcPortalBrowser.
          // Web Dynpro or BEx will submit the form with the sapbc-post-param
          return true;
        }
      
        // userGesture is not passed on; the host only gets isRedirect.
        bool retVal = BeforeBrowse(browserControl, browser, frame, request, isRedirect);
        if (retVal)
        {
          Log<Ambits.Chrome>.Verbose("OnBeforeBrowse returns true to cancel the request");
        }

        return retVal;
      }
      
      return false;
    }

    public bool OnOpenUrlFromTab(IWebBrowser browserControl, IBrowser browser, IFrame frame, string targetUrl,
      WindowOpenDisposition targetDisposition, bool userGesture)
    {
      // Background tabs opened by a user gesture and every new window, gesture or not, go to the
      // host. Foreground tabs and popups keep Chromium's default handling.
      if ((userGesture && targetDisposition == WindowOpenDisposition.NewBackgroundTab) ||
          targetDisposition == WindowOpenDisposition.NewWindow)
      {
        var targetMode = BrowserNavigationMode.TAB;

        if (targetDisposition == WindowOpenDisposition.NewWindow)
        {
          targetMode = BrowserNavigationMode.NEW_WINDOW;
        }
        
        OpenLink?.Invoke(targetUrl, targetMode);

        // True tells CEF the open was handled here, so CEF does not open the URL itself.
        return true;
      }

      return false;
    }

    public IResourceRequestHandler GetResourceRequestHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame,
      IRequest request, bool isNavigation, bool isDownload, string requestInitiator, ref bool disableDefaultHandling)
    {
      // The same instance serves every request, so its blocked-URL map is shared by all of them.
      // Null gives CEF default handling.
      return ResRequestHandler;
    }

    public bool OnCertificateError(IWebBrowser browserControl, IBrowser browser, CefErrorCode errorCode, string requestUrl, ISslInfo sslInfo, IRequestCallback callback)
    {

      // A true result from the host rejects the certificate and cancels the request; false accepts
      // the certificate despite the error.
      var retVal = CertificateError(requestUrl, errorCode, sslInfo);
      if (retVal)
      {
        callback.Cancel();
        return false;
      }

      // Continue(true) lets the load go on with the certificate that raised the error.
      callback.Continue(true);
      return true;
    }

    public void OnPluginCrashed(IWebBrowser browserControl, IBrowser browser, string pluginPath)
    {
    }

    public bool GetAuthCredentials(IWebBrowser browserControl,
      IBrowser browser,
      string originUrl,
      bool isProxy,
      string host,
      int port,
      string realm,
      string scheme,
      IAuthCallback callback)
    {
      Log<Ambits.Chrome>.Verbose("authenication credentials are needed from the user for host " + host + " and port " + port);

      AuthCredentialNeeded?.Invoke(originUrl, isProxy, host, port, realm, scheme, callback);

      // True tells CEF to wait for the callback, which is passed to the AuthCredentialNeeded
      // subscriber to complete.
      return true;
    }

    public bool OnSelectClientCertificate(
      IWebBrowser browserControl,
      IBrowser browser,
      bool isProxy,
      string host,
      int port,
      X509Certificate2Collection certificates,
      ISelectClientCertificateCallback callback)
    {
      // False leaves client-certificate selection to CEF's default behaviour.
      return false;
    }

    public void OnRenderProcessTerminated(
      IWebBrowser browserControl,
      IBrowser browser,
      CefTerminationStatus status)
    {
      Log<Ambits.Chrome>.Verbose("OnRenderProcessTerminated occurs with status = " + status);

      // Subscribers get no termination status; it only goes to the trace.
      RendererTerminated?.Invoke();
    }

    /// <summary>
    /// Called on the CEF IO thread when a page requests a new file system quota.
    /// </summary>
    /// <param name="browserControl">the ChromiumWebBrowser control that embeds the browser</param>
    /// <param name="browser">the browser object</param>
    /// <param name="originUrl">URL of the originating that caused the new file system quota request.</param>
    /// <param name="newSize">New size of the quota.</param>
    /// <param name="callback">call IRequestCallback::Continue(true) if the client allows increasing the quota.</param>
    public bool OnQuotaRequest(
      IWebBrowser browserControl, 
      IBrowser browser, 
      string originUrl, 
      long newSize,
      IRequestCallback callback)
    {
      Log<Ambits.Chrome>.Verbose("OnQuotaRequest is called with newSize = " + newSize + " Bytes");
      // StorageQuotaLimit is in megabytes. For example, a limit of 50 gives 50 * 1048576 =
      // 52428800 bytes.
      int storageQuotaInBytes = 1048576 * Settings.StorageQuotaLimit;

      long freeBytesOfBrowserCache;
      var getFreeBytesSuccess = Settings.GetFreeBytesOfBrowserCache(out freeBytesOfBrowserCache);
      if (getFreeBytesSuccess)
      {
        // Only half of the free cache space counts. For example, 10 GB free allows requests up to
        // 5 GB.
        freeBytesOfBrowserCache = Convert.ToInt64(freeBytesOfBrowserCache * 0.5);
      }
      else
      {
        // We don't given any confidence how much free space there is available for the browser cache
        // so the fall back is here to make the decision only on the storage quota limit
        freeBytesOfBrowserCache = newSize;
      }

      string cancelQuotaReason = "Requested quota is denied.";
      // Both the halved free space and the admin limit must cover newSize. When free space is
      // unknown, the first check always passes and only the limit decides.
      if (freeBytesOfBrowserCache >= newSize)
      {
        if (newSize <= storageQuotaInBytes)
        {
          Log<Ambits.Chrome>.Verbose("Requested quota is allowed. StorageQuotaLimit (" + storageQuotaInBytes +
                                     " Bytes) is not reached");
          callback.Continue(true);
          return true;
        }
        else
        {
          cancelQuotaReason += " Value of admin setting StorageQuotaLimit (" + storageQuotaInBytes + " Bytes) is not sufficient. Please adjust admin setting StorageQuotaLimit.";
        }
      }
      else
      {
        cancelQuotaReason += " Current free disk space of " + Settings.CachePath + " (" + freeBytesOfBrowserCache + " Bytes) is not sufficient.";
      }
      
      Log<Ambits.Chrome>.Verbose(cancelQuotaReason);
      
      // False refuses the quota; the callback is released without being continued.
      callback.Dispose();
      return false;
    }

    /// <summary>
    /// No longer maintained
    /// </summary>
    public void OnRenderViewReady(IWebBrowser browserControl, IBrowser browser)
    {
    }
  }
}
