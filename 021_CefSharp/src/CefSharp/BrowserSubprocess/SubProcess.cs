/*
 * Provides a disposable base for the browser subprocess. It holds a CefAppHandle and exposes two
 * virtual hooks, OnBrowserCreated and OnBrowserDestroyed, which do nothing here and are overridden
 * by subclasses such as WcfEnabledSubProcess. Disposal passes null to the handle's op_Assign. On
 * the managed path it then disposes the handle itself.
 */
using System;

using CefSharp.Internals;
using System.ServiceModel;
using System.Runtime.ExceptionServices;
using System.Security.Principal;
using System.Diagnostics;

namespace CefSharp.BrowserSubprocess
{
    /// <summary>
    /// Base class that handles subprocess communication to enable hosting web content
    /// Most applications should make use of <see cref="CefSharp.BrowserSubprocess.WcfEnabledSubProcess"/>
    /// </summary>
    public partial class SubProcess : IDisposable
    {
        private readonly CefAppHandle _cefApp;
        public static string Trace = null;

        /// <summary>
        /// Passes null to the handle's op_Assign, the same step both Dispose paths take.
        /// </summary>
        private unsafe void ReleaseCefApp()
        {
            _cefApp.op_Assign(null);
        }

        private unsafe void FinalizeCefApp()
        {
            _cefApp.op_Assign(null);
        }

        /// <summary>
        /// Empty hook that subclasses override to act on each newly created browser.
        /// </summary>
        public virtual void OnBrowserCreated(CefBrowserWrapper cefBrowserWrapper)
        {

        }

        public virtual void OnBrowserDestroyed(CefBrowserWrapper cefBrowserWrapper)
        {

        }

        /// <summary>
        /// Static, so it can be called before any SubProcess instance exists.
        /// </summary>
        public static void EnableHighDPISupport()
        {
            Module1.CefEnableHighDPISupport();
        }

        /// <summary>
        /// When disposing is true, the try/finally still disposes the handle if op_Assign throws.
        /// When it is false, only op_Assign(null) runs and the handle object is left alone.
        /// </summary>
        [HandleProcessCorruptedStateExceptions]
        protected virtual unsafe void Dispose(bool disposing)
        {
            if (disposing)
            {
                // get rid of managed resources
                try
                {
                    _cefApp.op_Assign(null);
                }
                finally
                {
                    ((IDisposable)_cefApp).Dispose();
                }

            }
            else
            {
                // get rid of unmanaged resources
                _cefApp.op_Assign(null);
            }
        }

        public void Dispose()
        {
            Dispose(true);
            // Cleanup has already run through Dispose(true), so the GC is told not to finalize
            // this object again.
            GC.SuppressFinalize(this);
        }
    }
}
