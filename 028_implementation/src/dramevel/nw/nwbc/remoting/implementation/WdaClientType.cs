using System;
using System.Diagnostics.CodeAnalysis;

namespace dramevel.nw.nwbc.remoting.implementation
{
    /// <summary>
    /// The client type for Webdynpro
    /// </summary>
    [Serializable]   // For IPC Channel
    [SuppressMessage ("Microsoft.StyleCop.CSharp.DocumentationRules", "SA1600:ElementsMustBeDocumented", Justification="Not worth it")]
    public enum WdaClientType
    {
        /// <summary>
        /// Zero is the default, so an unset field reads as Auto.
        /// </summary>
        Auto = 0,

        /// <summary>
        /// Numeric values are shared across the IPC channel; append new members at the end.
        /// </summary>
        Html
    }
}
