namespace dramevel.nw.nwbc.extension_api.datacontext {
    /// <summary>
    /// Read-only view handed to COM callers, who walk it with count and at in place of a .NET
    /// enumerator.
    /// </summary>
    public interface ImmutableArray {
        /// <summary>
        /// number of elements in array
        /// </summary>
        int count {
            // Valid indexes for at run from 0 to count - 1; a count of 0 means the array is empty.
            get;
        }
        /// <summary>
        /// Element at index i
        /// </summary>
        object at( int i );
    }
}
