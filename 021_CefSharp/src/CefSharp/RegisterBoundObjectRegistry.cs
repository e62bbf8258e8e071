/*
 * Holds JavascriptAsyncMethodCallback objects under increasing long ids. SaveMethodCallback stores
 * a callback and returns its id. TryGetAndRemoveMethodCallback hands a callback back once and
 * drops it. Dispose disposes whatever is still stored and empties the dictionary.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using CefSharp.Internals.Async;

namespace CefSharp
{
    internal class RegisterBoundObjectRegistry : IDisposable
    {
        private readonly Dictionary<long, JavascriptAsyncMethodCallback> _methodCallbacks;
        /// <summary>
        /// Last id handed out. It starts at 0, so the first saved callback gets id 1.
        /// </summary>
        private long _lastCallback;

        public RegisterBoundObjectRegistry()
        {
            _methodCallbacks = new Dictionary<long, JavascriptAsyncMethodCallback>();
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // get rid of managed resources
                this.DisposeMethodCallbacks();
            }
        }

        private void DisposeMethodCallbacks()
        {
            foreach (var callback in _methodCallbacks.Values)
            {
                // SaveMethodCallback accepts null callbacks, so null entries are skipped here.
                if (callback != null)
                {
                    callback.Dispose();
                }
            }

            // Clearing after disposal means a later TryGetAndRemoveMethodCallback returns false
            // instead of handing out a disposed callback.
            _methodCallbacks.Clear();
        }

        public long SaveMethodCallback(JavascriptAsyncMethodCallback callback)
        {
            // Increments before returning: successive calls yield 1, 2, 3, and so on, so within
            // the long range each id is new and Add does not hit a duplicate key.
            var id = Interlocked.Increment(ref _lastCallback);

            _methodCallbacks.Add(id, callback);

            return id;
        }

        public bool TryGetAndRemoveMethodCallback(long id, ref JavascriptAsyncMethodCallback callback)
        {
            // On a miss, TryGetValue writes null into the ref argument, so the caller's callback
            // variable is overwritten even though false is returned.
            if (_methodCallbacks.TryGetValue(id, out callback))
            {
                _methodCallbacks.Remove(id);

                return true;
            }

            return false;
        }


        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
