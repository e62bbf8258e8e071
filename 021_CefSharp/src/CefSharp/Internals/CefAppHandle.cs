/*
 * Wraps a raw pointer to a CefAppUnmanagedWrapper that starts out null. Equality and hashing are
 * based on that pointer alone. Dispose chooses between dwu and dwt depending on whether it runs
 * from Dispose() or not.
 */
using System;
using System.Security;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;

namespace CefSharp.Internals
{
    internal sealed unsafe partial class CefAppHandle : IDisposable
    {
        CefAppUnmanagedWrapper* _ptr;

        public CefAppHandle()
        {
            _ptr = null;
        }

        public CefAppUnmanagedWrapper* GetPointer()
        {
            return _ptr;

        }

        /// <summary>
        /// Two handles are equal only if they have the exact same runtime type and the same
        /// pointer, so two fresh handles holding null compare equal.
        /// </summary>
        public sealed override bool Equals(object obj)
        {
            if (obj != null && obj.GetType() == this.GetType())
            {
                var compare_to = (CefAppHandle)obj;
                return (compare_to._ptr == this._ptr);
            }
            else
            {
                return false;
            }
        }
        /// <summary>
        /// The pointer is cast to int, which keeps only its low 32 bits on 64-bit. Equal handles
        /// still get equal hash codes.
        /// </summary>
        public sealed override int GetHashCode() { return (int)_ptr; }


        #region IDisposable Members
        [HandleProcessCorruptedStateExceptions]
        protected void Dispose(Boolean disposing)
        {
            if (disposing)
            {
                // get rid of managed resources
                dwu();
            }
            else
            {
                // get rid of unmanaged resources
                dwt();
            }

        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
