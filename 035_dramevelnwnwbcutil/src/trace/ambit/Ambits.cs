namespace dramevel.nw.nwbc.util.trace.ambit
{
    /// <summary>
    /// The code ambits shared by the NWBC libraries and browser parts.
    /// </summary>
    public class Ambits
    {
        /// <summary>Web browser controls.</summary>
        public class Browser : Ambit
        {
        }

        /// <summary>The Chromium browser control.</summary>
        public class Chrome : Browser
        {
        }

        /// <summary>The runtime (connections, navigation).</summary>
        public class Runtime : Ambit
        {
        }

        /// <summary>The process agent client.</summary>
        public class ProcessAgent : Ambit
        {
        }
    }
}
