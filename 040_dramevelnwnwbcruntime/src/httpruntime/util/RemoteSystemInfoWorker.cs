using System;
using System.Threading;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.runtime;

namespace dramevel.nw.nwbc.httpruntime.util
{
    /// <summary>
    /// The system a page on another host than its connection's runs on, as its URL tells: the host as system, the
    /// client and language of its parameters (else the connection's), the connection's user.
    /// </summary>
    public static class RemoteSystemInfoWorker
    {
        public delegate object AsyncDelegate(SystemInfoData systemInfoData);

        /// <summary>Hands the system info of <paramref name="current"/> to the handler, later, on the caller's thread.</summary>
        public static void AsyncProvideSystemInfo(AsyncDelegate handler, string url, Uri current, Connection connection)
        {
            var info = new SystemInfoData(
                BaseUrlUtil.GetUrlParameterValue(url, "sap-client") ?? connection.Client,
                current.Host,
                BaseUrlUtil.GetUrlParameterValue(url, "sap-language") ?? connection.Language,
                connection.CurrentUser,
                null);
            var context = SynchronizationContext.Current ?? new SynchronizationContext();
            context.Post(state => handler(info), null);
        }
    }
}
