using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Runtime.ConstrainedExecution;
using System.Security;
using System.Runtime.CompilerServices;
using System.Threading;

/// <summary>
/// 24 bytes in all; only the first 8 are the declared field.
/// </summary>
[NativeCppClass]
[StructLayout(LayoutKind.Sequential, Size = 24)]
internal struct CefAccessibilityHandler
{
    private Int64 _cef_accessibility_handler;
}

[NativeCppClass]
[StructLayout(LayoutKind.Sequential, Size = 24)]
internal struct CefApp
{
    private Int64 _cef_app;
}

[NativeCppClass]
[StructLayout(LayoutKind.Sequential, Size = 24)]
internal struct CefAudioHandler
{
    private Int64 _cef_audio_handler;
}

/// <summary>
/// Size 8 equals the Int64 field, so this struct has no padding, unlike the 24-byte Cef structs
/// above.
/// </summary>
[NativeCppClass]
[StructLayout(LayoutKind.Sequential, Size = 8)]
internal struct CefBaseRefCounted
{
    private Int64 _cef_base_ref_counted;
}

[NativeCppClass]
[StructLayout(LayoutKind.Sequential, Size = 8)]
internal struct CefBaseScoped
{
    private Int64 _cef_base_scoped;
}

namespace StandardExceptions
{
    /// <summary>
    /// 16 bytes with one declared Int64, so the second 8 bytes are reachable only through pointers.
    /// </summary>
    [NativeCppClass]
    [StructLayout(LayoutKind.Sequential, Size = 16)]
    internal unsafe struct exception_ptr
    {
        private Int64 m_;
        
        [SpecialName]
        public static void CopyExceptionPointer(exception_ptr* target, exception_ptr* source)
        {
            Module1.__ExceptionPtrCopy((void*)target, (void*)source);
        }
        
        [SpecialName]
        public static void DestroyExceptionPointer(exception_ptr* target)
        {
            Module1.__ExceptionPtrDestroy((void*)target);
        }
    }
}
namespace b
{
    /// <summary>
    /// Inherits the non-generic Stack, so handlers are stored as object and cast back to
    /// EventHandler when they run.
    /// </summary>
    internal unsafe class ModuleUninitializer : Stack
    {
        /// <summary>
        /// Created in the static constructor before the instance. The instance constructor
        /// subscribes to the unload events, and a handler running with a null lock would make
        /// Monitor.Enter throw.
        /// </summary>
        private static object @lock;
        
        internal static ModuleUninitializer _ModuleUninitializer;
        
        [SecuritySafeCritical]
        internal unsafe void AddHandler(EventHandler handler)
        {
            Boolean lockTaken = false;
            // Marks the following try as a constrained execution region, so the finally that
            // releases the lock is prepared in advance.
            RuntimeHelpers.PrepareConstrainedRegions();
            try {
                RuntimeHelpers.PrepareConstrainedRegions();
                // The ref lockTaken form records whether the lock was really acquired, so the
                // finally releases it only in that case.
                Monitor.Enter(ModuleUninitializer.@lock, ref lockTaken);
                // Prepares the handler ahead of time, so running it during unload does not need
                // new compilation.
                RuntimeHelpers.PrepareDelegate(handler);
                base.Push(handler);
            }
            finally {
                if (lockTaken) {
                    Monitor.Exit(ModuleUninitializer.@lock);
                }
            }
        }
        
        [SecurityCritical]
        static ModuleUninitializer()
        {
            ModuleUninitializer.@lock = new object();
            ModuleUninitializer._ModuleUninitializer = new ModuleUninitializer();
        }
        
        [SecuritySafeCritical]
        private ModuleUninitializer()
        {
            EventHandler f = this.SingletonDomainUnload;
            AppDomain.CurrentDomain.DomainUnload += f;
            // The same method is attached to both DomainUnload and ProcessExit.
            AppDomain.CurrentDomain.ProcessExit += f;
        }
        
        [PrePrepareMethod]
        [SecurityCritical]
        private unsafe void SingletonDomainUnload(Object source, EventArgs arguments)
        {
            Boolean lockTaken = false;
            RuntimeHelpers.PrepareConstrainedRegions();
            try {
                RuntimeHelpers.PrepareConstrainedRegions();
                Monitor.Enter(ModuleUninitializer.@lock, ref lockTaken);
                // A Stack enumerates from the top. Handlers A then B added through AddHandler
                // therefore run as B, then A.
                IEnumerator enumeratorValue = this.GetEnumerator();
                try {
                    while (enumeratorValue.MoveNext()) {
                        EventHandler element = (EventHandler)enumeratorValue.Current;
                        // Each handler receives the event's own source and arguments. Handlers are
                        // not popped, so the stack keeps them after they run.
                        element.Invoke(source, arguments);
                    }
                }
                finally {
                    IEnumerator enumerator = enumeratorValue;
                    // The non-generic enumerator is disposed only if it implements IDisposable.
                    if (enumerator is IDisposable) {
                        ((IDisposable)(enumerator)).Dispose();
                    }
                }
            }
            finally {
                if (lockTaken) {
                    Monitor.Exit(ModuleUninitializer.@lock);
                }
            }
        }
    }
}
