using System;
using System.Windows;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using Ambits = dramevel.nw.nwbc.util.trace.Ambits;
using Logger = dramevel.nw.nwbc.util.trace.Log;
using SecurityUtil = dramevel.nw.nwbc.runtime.implementation.SecurityUtil;
using NetworkInformation = System.Net.NetworkInformation;

namespace dramevel.nw.nwbc.core.implementation.canvas.browser
{
    /// <summary>
    /// Helper Class for Navigation Handling
    /// </summary>
    internal class TargetFrameData
    {
        // The browser url requesting the data
        public String BrowserUrl;
        // The frame url requesting the data
        public String FrameUrl;
        // The frame name in which to redirect the web page to
        public string TargetFrame;
        // The interceptor to handle the request
        public IOpenInterceptor Interceptor;
        // The id of the session in which the requested frame should be displayed
        public String BrowserSessionId;
        // The security zone the frame is part of
        public SecurityUtil.Zone SecurityZone;

        /// <summary>
        /// All values are stored as given, with no checks; null strings or a null interceptor are
        /// kept as they are.
        /// </summary>
        public TargetFrameData(String browserUrl, String frameUrl,
                string targetFrame, IOpenInterceptor interceptor,
                    String sessionId, SecurityUtil.Zone zone)
        {
            BrowserUrl = browserUrl;
            FrameUrl = frameUrl;
            TargetFrame = targetFrame;
            Interceptor = interceptor;
            BrowserSessionId = sessionId;
            SecurityZone = zone;
        }
    }
}
