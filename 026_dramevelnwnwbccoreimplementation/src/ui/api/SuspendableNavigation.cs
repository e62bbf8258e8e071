/*
 * Counts nested navigation suspensions; SuspendNavigation suspends on construction and allows
 * again on Dispose, so a using block pairs the calls. IsSuspended stays true until every suspend
 * is matched.
 */
using System;

namespace dramevel.nw.nwbc.core.implementation.ui.api
{
    internal class SuspendNavigation : IDisposable
    {
        private readonly ISuspendableNavigation _navigationSuspendable;

        public SuspendNavigation(ISuspendableNavigation navigationSuspendable)
        {
            _navigationSuspendable = navigationSuspendable;
            _navigationSuspendable.SuspendNavigation();
        }

        public void Dispose()
        {
            _navigationSuspendable.AllowNavigation();
        }
    }

    internal class SuspendableNavigation : ISuspendableNavigation
    {
        private int _suspendNavigationCounter;

        public void SuspendNavigation()
        {
            _suspendNavigationCounter++;
        }

        public void AllowNavigation()
        {
            if (_suspendNavigationCounter > 0)
            {
                _suspendNavigationCounter--;
            }
            else
            {
                // Allowing more often than suspended throws rather than letting the counter go
                // negative: one suspend followed by two allows throws on the second.
                throw new ApplicationException("SuspendNavigation underflow");
            }
        }

        public bool IsSuspended
        {
            get { return _suspendNavigationCounter > 0; }
        }
    }
}
