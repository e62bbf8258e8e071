using System;

namespace dramevel.nw.nwbc.plugin_api {
    /// <summary>
    /// Base class of all plug-in extensions. Each extension carries the description of its implementation,
    /// which the host uses to name it (traces, data-context authors, scheduling).
    /// </summary>
    public class Extension {

        public Extension() {
            ExtensionInfo = new ExtensionInfo(GetType());
        }

        /// <summary>
        /// Describes this extension; set to the extension's own type on construction, the host may replace it.
        /// </summary>
        public ExtensionInfo ExtensionInfo { get; set; }
    }

    /// <summary>
    /// Description of a plug-in extension.
    /// </summary>
    public class ExtensionInfo {

        public ExtensionInfo(Type implementationType) {
            ImplementationType = implementationType;
        }

        /// <summary>
        /// The class that implements the extension.
        /// </summary>
        public Type ImplementationType { get; private set; }

        public override string ToString() {
            return ImplementationType == null ? "(unknown)" : ImplementationType.FullName;
        }
    }
}
