/*
 * Gives each browser created in this render process a WCF channel back to the host process. The
 * first browser's id is kept in _parentBrowserId. OnBrowserCreated builds a service name from the
 * parent process id and a browser id, opens a ChannelFactory and a channel, and stores both on the
 * CefBrowserWrapper. OnBrowserDestroyed later closes or aborts the two and clears them from the
 * wrapper, so for each browser the two hooks must run in that order.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using CefSharp.Internals;
using System.ServiceModel;

namespace CefSharp.BrowserSubprocess
{
    /// <summary>
    /// Communicates from the Render Sub Process back to the Host Process
    /// Expected that databinding methods will be called from this class
    /// and results marshalled using WCF
    /// </summary>

    public class WcfEnabledSubProcess : SubProcess
    {
        /// <summary>
        /// Id of the first browser passed to OnBrowserCreated. It is null until then, and this
        /// class never clears it.
        /// </summary>
        private int? _parentBrowserId;
        private int  _parentProcessId;

        public WcfEnabledSubProcess(int parentProcessId, IEnumerable<string> args) : base(args)
        {
            bool success = false;

            try
            {
                _parentProcessId = parentProcessId;

                success = true;
            }
            finally
            {
                // success only stays false if the assignment above throws, so Dispose(true) runs
                // only on a failed construction.
                if (!success)
                {
                    //now only clean up if we failed, otherwise we have to wait until the process exists
                    this.Dispose(true);
                }
            }
        }

        public override void OnBrowserCreated(CefBrowserWrapper browser)
        {
            // Example: if browser 1 arrives first, _parentBrowserId becomes 1, and a later browser
            // 2 leaves it at 1.
            if (!_parentBrowserId.HasValue)
            {
                _parentBrowserId = browser.BrowserId;
            }

            if (_parentBrowserId.HasValue)
            {
                int childPID = _parentBrowserId.Value;
                // Popups share the first browser's id. With parent process 500 and first browser
                // 1, a popup uses (500, 1), while a non-popup browser 3 uses (500, 3).
                if (browser.IsPopup)
                {
                    childPID = _parentBrowserId.Value;
                }
                else
                {
                    childPID = browser.BrowserId;
                }

                var serviceName = RenderprocessClientFactory.GetServiceName(_parentProcessId, childPID);
                
                var channelFactory = new ChannelFactory<IBrowserProcess>(BrowserProcessServiceHost.CreateBinding(), new EndpointAddress(serviceName));
                // The factory is opened before CreateChannel is called on it.
                channelFactory.Open();

                var proxy = channelFactory.CreateChannel();
                var proxyAsClient = (System.ServiceModel.IClientChannel)proxy;

                // If the channel fails to open, the exception is swallowed and the wrapper's
                // ChannelFactory and BrowserProcess are not set by this call.
                try
                {
                    proxyAsClient.Open();
                    browser.ChannelFactory = channelFactory;
                    browser.BrowserProcess = proxy;
                }
                catch (Exception)
                {
                }
            }



        }

        public override void OnBrowserDestroyed(CefBrowserWrapper browser)
        {
            var channelFactory = browser.ChannelFactory;

            try
            {
                // Close can throw. The catch then falls back to Abort, which tears the factory
                // down without a graceful close.
                if (channelFactory != null && channelFactory.State == CommunicationState.Opened)
                {
                    channelFactory.Close();
                }
            }
            catch (Exception)
            {
                // Reached only when Close threw, which requires a non-null factory, so
                // channelFactory is not null here.
                channelFactory.Abort();
            }


            var browserProcess = browser.BrowserProcess;
            // Casting a null BrowserProcess gives a null channel, so a browser that never got a
            // proxy skips the close below.
            var channel = (System.ServiceModel.IClientChannel)browserProcess;

            try
            {
                if (channel != null && channel.State == CommunicationState.Opened)
                {
                    channel.Close();
                }
            }
            catch (Exception)
            {
                channel.Abort();
            }


            // With both references cleared, a repeated OnBrowserDestroyed for the same wrapper
            // finds nothing to close.
            browser.ChannelFactory = null;
            browser.BrowserProcess = null;
        }
    }
}
