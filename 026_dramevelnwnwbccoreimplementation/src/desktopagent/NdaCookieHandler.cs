/*
 * Sends cookies added in this process to the desktop agent and loads cookies received from it into
 * the internal cookie store. Every instance subscribes to CookieHandler.CookieAdded in its
 * constructor.
 */
using System;
using System.Net;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.util.cookiestore;
using dramevel.nw.nwbc.runtime.implementation;

namespace dramevel.nw.nwbc.core.implementation.desktopagent
{
  public class NdaCookieHandler
  {
    public NdaCookieHandler()
    {
      CookieHandler.Instance.CookieAdded += OnCookieAdded;
    }

    private void OnCookieAdded(object sender, CookieHandler.CookieAddedArgs e)
    {
      var activeConnection = FederatedRuntime.INSTANCE.ActivePrimaryConnection;
      // Without an active primary connection the cookie is not forwarded.
      if (activeConnection != null)
      {
        NdaHandler.Instance.SendCookieAdded(activeConnection.Name, e.Url, e.CookieHeader);
      }
    }

    public Boolean ParseCookies(String connectionName, String url, ParamPipeMessage msg)
    {
      msg.Parse();
      Boolean isCookieDataValid;
      msg.GetParameterValue("isCookieDataValid", out isCookieDataValid);
      int cookieCount;
      msg.GetParameterValue("cookieCount", out cookieCount);
      // Cookies come as parameters "Cookie1" to "Cookie<cookieCount>"; empty entries are skipped.
      // True is returned for valid data with a positive count, even if every entry was empty.
      if (isCookieDataValid && cookieCount > 0)
      {
        var cookieStore = CookieHandler.Instance.GetInternalCookieStore();
        // read and set all cookies
        for (int cu = 1; cu <= cookieCount; cu++)
        {
          string cookieStr;
          msg.GetParameterValue("Cookie" + cu, out cookieStr);
          if (!String.IsNullOrEmpty(cookieStr))
          {
            var cookie = CookieHandler.ParseCookie(new Uri(url), cookieStr);
            cookieStore.Add(new Uri(url), cookie, cookieStr);
          }
        }
        return true;
      }
      return false;
    }
  }
}
