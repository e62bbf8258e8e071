using System;

namespace dramevel.nw.nwbc.core.implementation.canvas.browser
{
    /// <summary>
    /// Interceptor to handle various URLs occurring in the Browser control.
    /// </summary>
    internal interface IOpenInterceptor : IDisposable
    {
        /// <summary>
        /// Redeclared with new, so callers holding this interface call this member.
        /// </summary>
        new void Dispose();

        /// <summary>
        /// Flags the interceptor for disposal later instead of disposing at once.
        /// </summary>
        void MarkForDisposing();
    }

}
