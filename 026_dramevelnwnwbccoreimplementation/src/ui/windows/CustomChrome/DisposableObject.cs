/*
 * Base class for the dispose pattern: Dispose and the finalizer both run Dispose(bool), which
 * raises Disposing once, releases managed resources only on explicit disposal and native ones in
 * both cases, and then marks the object disposed. Subclasses override the two virtual hooks.
 */
namespace dramevel.nw.nwbc.core.implementation.ui.windows.CustomChrome
{
    using System;
    using System.Runtime.InteropServices;
    using dramevel.nw.nwbc.uiutil.implementation;

    /// <summary>
    /// form https://docs.microsoft.com/en-us/dotnet/standard/garbage-collection/implementing-dispose
    /// </summary>
    [ComVisible(true)]
    public class DisposableObject : IDisposable
    {
        private EventHandler _disposing;
        public event EventHandler Disposing
        {
            // Subscribing or unsubscribing after disposal throws ObjectDisposedException.
            add
            {
                this.ThrowIfDisposed();
                this._disposing += value;
            }

            remove
            {
                this.ThrowIfDisposed();
                this._disposing -= value;
            }
        }

        // This code added to correctly implement the disposable pattern.
        public void Dispose()
        {
            this.Dispose(true);
            // After explicit disposal the finalizer no longer runs, since all cleanup has already
            // happened.
            GC.SuppressFinalize(this);
        }

        public bool IsDisposed { get; private set; }

        protected void Dispose(bool disposing)
        {
            if (!this.IsDisposed)
            {
                try
                {
                    this._disposing.RaiseEvent(this);
                    this._disposing = null;

                    if (disposing)
                    {
                        this.DisposeManagedResources();
                    }

                    this.DisposeNativeResources();
                }
                finally
                {
                    // Set in finally, so a throwing handler or hook still leaves the object
                    // disposed and cleanup is never attempted twice.
                    this.IsDisposed = true;
                }
            }
        }

        protected virtual void DisposeManagedResources()
        {
        }

        protected virtual void DisposeNativeResources()
        {
        }

        ~DisposableObject()
        {
            this.Dispose(false);
        }

        protected void ThrowIfDisposed()
        {
            if (this.IsDisposed)
            {
                throw new ObjectDisposedException(this.GetType().Name);
            }
        }
    }
}
