using System;

namespace dramevel.nw.nwbc.util.trace.ambit
{
    /// <summary>Measures how long something (a session) has been left alone since it was last used.</summary>
    public class IdleTimer
    {
        private DateTime _lastUse = DateTime.UtcNow;

        public IdleTimer()
        {
            IsActive = true;
        }

        /// <summary>False once the idle check is switched off for this timer.</summary>
        public bool IsActive { get; set; }

        /// <summary>The time since the last <see cref="Reset"/> (or since the timer was made).</summary>
        public TimeSpan IdleTime
        {
            get { return DateTime.UtcNow - _lastUse; }
        }

        /// <summary>Marks a use: the idle time starts again from zero.</summary>
        public void Reset()
        {
            _lastUse = DateTime.UtcNow;
        }
    }
}
