using System;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    /// <summary>
    /// Implemented by view models that ask their view to move keyboard focus to them by raising
    /// FocusRequested.
    /// </summary>
    public interface IRequestFocus
    {
        /// <summary>
        /// An instance can obtain focus.
        /// </summary>
        event EventHandler<FocusRequestedEventArgs> FocusRequested;
    }
}
