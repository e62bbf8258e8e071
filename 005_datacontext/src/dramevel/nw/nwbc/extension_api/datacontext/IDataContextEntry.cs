using System.Runtime.InteropServices;

namespace dramevel.nw.nwbc.extension_api.datacontext {
    /// <summary>
    /// Visible to COM because write and entry hand instances of this interface back to COM callers.
    /// </summary>
    [ComVisible(true)]
    public interface IDataContextEntry {
        /// <summary>
        /// Returns the value of the entry identified by this
        /// </summary>
        string value {
            // Readable and writable, so a caller may change the value of the entry it received.
            get;
            set;
        }

        /// <summary>
        /// Returns the type of the value
        /// </summary>
        string dataType {
            // Describes the type of value as a string; the setter lets a caller change it
            // alongside the value.
            get;
            set;
        }

    }
}
