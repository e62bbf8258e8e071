using System;

namespace dramevel.nw.nwbc.config
{
    /// <summary>A configuration file cannot be read or written; the message tells why.</summary>
    public class InvalidFileAccessException : Exception
    {
        public InvalidFileAccessException(string message) : base(message)
        {
        }
    }
}
