namespace dramevel.nw.nwbc.util
{
    using System;

    /// <summary>An error the NWBC program raises itself (e.g. a call on the wrong thread, a navigation that failed).</summary>
    public class NwbcException : Exception
    {
        public NwbcException(string message) : base(message)
        {
        }

        public NwbcException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
