using System;
using System.Runtime.InteropServices;

namespace BrowserUtil
{
    /// <summary>
    /// Default interface of the native HTTP interceptor (HttpInterceptorClass): start and stop the
    /// interception, DispIds as the class gives them.
    /// </summary>
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(TypeLibTypeFlags.FDispatchable)]
    public interface IHttpInterceptor
    {
        [DispId(1)]
        void Start();

        [DispId(2)]
        void Stop();
    }

    /// <summary>
    /// The interceptor as one type: its interface together with its events.
    /// </summary>
    public interface HttpInterceptor : IHttpInterceptor, _IHttpInterceptorEvents_Event
    {
    }

    /// <summary>
    /// Outgoing event interface of the interceptor; the signatures are those of
    /// _IHttpInterceptorEvents_SinkHelper; its interface ID is the one _IHttpInterceptorEvents_EventProvider
    /// asks the native interceptor for. The native DispIds are not known.
    /// </summary>
    [Guid("4461E2C8-9B13-4722-A95D-04C992843293")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(TypeLibTypeFlags.FDispatchable)]
    public interface _IHttpInterceptorEvents
    {
        void OnResponse(string strMethod, string strUrl, ref bool pfCancel);
        void OnRequest(string strService, string strProtocol, ref bool pfCancel);
        void OnTraceMessage(string strMessage);
        void OnEmulationModeSet(string strExe, string strMode);
        void OnEmulationModeMissing(string strExe, ref string strMode);
        void OnSecurityIssue(string strInfo, string strExe, ref bool pfCancel);
        void OnCookiesSet(string requestURL, string cookieString);
    }

    /// <summary>
    /// .NET events of the interceptor, served by _IHttpInterceptorEvents_EventProvider.
    /// </summary>
    [ComEventInterface(typeof(_IHttpInterceptorEvents), typeof(_IHttpInterceptorEvents_EventProvider))]
    [ComVisible(false)]
    public interface _IHttpInterceptorEvents_Event
    {
        event _IHttpInterceptorEvents_OnResponseEventHandler OnResponse;
        event _IHttpInterceptorEvents_OnRequestEventHandler OnRequest;
        event _IHttpInterceptorEvents_OnTraceMessageEventHandler OnTraceMessage;
        event _IHttpInterceptorEvents_OnEmulationModeSetEventHandler OnEmulationModeSet;
        event _IHttpInterceptorEvents_OnEmulationModeMissingEventHandler OnEmulationModeMissing;
        event _IHttpInterceptorEvents_OnSecurityIssueEventHandler OnSecurityIssue;
        event _IHttpInterceptorEvents_OnCookiesSetEventHandler OnCookiesSet;
    }

    [ComVisible(false)]
    public delegate void _IHttpInterceptorEvents_OnResponseEventHandler([In] string strMethod, [In] string strUrl, [In, Out] ref bool pfCancel);

    [ComVisible(false)]
    public delegate void _IHttpInterceptorEvents_OnRequestEventHandler([In] string strService, [In] string strProtocol, [In, Out] ref bool pfCancel);

    [ComVisible(false)]
    public delegate void _IHttpInterceptorEvents_OnTraceMessageEventHandler([In] string strMessage);

    [ComVisible(false)]
    public delegate void _IHttpInterceptorEvents_OnEmulationModeSetEventHandler([In] string strExe, [In] string strMode);

    [ComVisible(false)]
    public delegate void _IHttpInterceptorEvents_OnEmulationModeMissingEventHandler([In] string strExe, [In, Out] ref string strMode);

    [ComVisible(false)]
    public delegate void _IHttpInterceptorEvents_OnSecurityIssueEventHandler([In] string strInfo, [In] string strExe, [In, Out] ref bool pfCancel);

    [ComVisible(false)]
    public delegate void _IHttpInterceptorEvents_OnCookiesSetEventHandler([In] string requestURL, [In] string cookieString);

    /// <summary>
    /// The interceptor's events on the COM class; the runtime routes them through
    /// _IHttpInterceptorEvents_EventProvider.
    /// </summary>
    public partial class HttpInterceptorClass
    {
        public virtual extern event _IHttpInterceptorEvents_OnResponseEventHandler OnResponse;
        public virtual extern event _IHttpInterceptorEvents_OnRequestEventHandler OnRequest;
        public virtual extern event _IHttpInterceptorEvents_OnTraceMessageEventHandler OnTraceMessage;
        public virtual extern event _IHttpInterceptorEvents_OnEmulationModeSetEventHandler OnEmulationModeSet;
        public virtual extern event _IHttpInterceptorEvents_OnEmulationModeMissingEventHandler OnEmulationModeMissing;
        public virtual extern event _IHttpInterceptorEvents_OnSecurityIssueEventHandler OnSecurityIssue;
        public virtual extern event _IHttpInterceptorEvents_OnCookiesSetEventHandler OnCookiesSet;
    }
}
