/*
 * Exposes any IList to COM as an ImmutableArray whose count and at read straight through to that
 * list.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;

namespace dramevel.nw.nwbc.extension_api.datacontext {
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [ComVisible(true)]
    public class ImmutableArrayImpl : ImmutableArray {
        /// <summary>
        /// Stores the caller's list reference, so later changes to that list are visible here.
        /// </summary>
        readonly IList _collection;
        public ImmutableArrayImpl( IList collection ) {
            if ( collection == null ) {
                throw new ArgumentNullException( "collection" );
            }
            _collection = collection;
        }

        public int count {
            get {
                return _collection.Count;
            }
        }
        /// <summary>
        /// The wrapped list's own indexer handles a bad index i.
        /// </summary>
        public object at( int i ) {
            return _collection[ i ];
        }
    }
}
