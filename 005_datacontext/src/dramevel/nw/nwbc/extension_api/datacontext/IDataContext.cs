using System;
using System.Runtime.InteropServices;

namespace dramevel.nw.nwbc.extension_api.datacontext {
    /// <summary>
    /// Exposed to COM, so the method names and parameter order are part of what script and COM
    /// callers bind to.
    /// </summary>
    [ComVisible(true)]
    public interface IDataContext : IDisposable {
        /// <summary>
        /// Read a data item ignoring the values in the current page
        /// </summary>
        /// <param name="name">the fully qualified key name of the item to read</param>
        /// <param name="namespace">an optional namespace name to override the namespace 
        /// of the current page: the string value or an instance of ImmutableArray</param>
        /// <param name="namespaceReadKey">an optional key to override the read key of the current
        /// namespace: a string or an instance of ImmutableArray</param>
        string read( string name, object @namespace = null, object namespaceReadKey = null );

        /// <summary>
        /// Writes a data item
        /// </summary>
        /// <param name="key">the fully qualified key name to write to</param>
        /// <param name="value">the value to write</param>
        /// <param name="namespace">an optional namespace name to override the namespace 
        /// of the current page: the string value or an instance of ImmutableArray</param>
        /// <param name="namespaceWriteKey">an optional key to override the write key of the current
        /// namespace: a string or an instance of ImmutableArray</param>
        /// <param name="namespaceReadKey">an optional key to override the read key of the current
        /// namespace: a string or an instance of ImmutableArray</param>
        [DispId( 0x385 )]
        IDataContextEntry write( string key, string value, object @namespace = null,
            object namespaceWriteKey = null, object namespaceReadKey = null );
        /// <summary>
        /// Removes a data item
        /// </summary>
        /// <param name="key">the fully qualified key name to remove</param>
        /// <param name="namespace">an optional namespace name to override the namespace 
        /// of the current page: the string value or an instance of ImmutableArray</param>
        /// <param name="namespaceWriteKey">an optional key to override the write key of 
        /// the current namespace: a string or an instance of ImmutableArray</param>
        void remove( string key, object @namespace = null, object namespaceWriteKey = null );

        /// <summary>
        /// Notifies all canvas about context change
        /// </summary>
        void publishChanges();

        /// <summary>
        /// Returns an entry describing a data item
        /// </summary>
        /// <param name="name">a the fully qualified key name of the item to read</param>
        /// <param name="namespace">an optional namespace name to override the namespace 
        /// of the current page: the string value or an instance of ImmutableArray</param>
        /// <param name="namespaceReadKey">an optional key to override the read key of the current
        /// namespace: a string or an instance of ImmutableArray</param>
        /// <param name="namespaceWriteKey">an optional key to override the write key of the current
        /// namespace: a string or an instance of ImmutableArray</param>
        /// <returns>an entry describing the key</returns>
        IDataContextEntry entry( string name, object @namespace = null, 
            object namespaceReadKey = null,
            object namespaceWriteKey = null );

        /// <summary>
        /// Return the list of namespaces known to this context
        /// </summary>
        /// <returns>the list of namespaces known to this context</returns>
        ImmutableArray listNamespaces();

        /// <summary>
        /// Return the list of keys for the given namespace
        /// </summary>
        /// <param name="namespace">namespace name: a string value or an instance of ImmutableArray</param>
        /// <param name="namespaceReadKey">read key for namespace: a string value or an instance of ImmutableArray</param>
        /// <returns>the list of read keys</returns>
        ImmutableArray listKeys( string @namespace,
            object namespaceReadKey = null );

        /// <summary>
        /// request canvas to re-read data context and update canvas display
        /// </summary>
        void asyncRefresh();

        /// <summary>
        /// Returns an XML snapshot of the data context.
        /// </summary>
        /// <returns>an XML snapshot of the data context</returns>
        string toXml();

        /// <summary>
        /// Creates a new data context from an XML string. You can use the toXML()
        /// to obtain a snapshot of the data context in it's entirety and the
        /// function lets you modify the context using the snapshot.
        /// </summary>
        void fromXml( string xml, bool mergeWithExisting );

        /// <summary>
        /// Subcribe to changes in a given namespace
        /// </summary>
        /// <param name="namespace">the namespace to (un)subscribe to (like: "test.test")</param>
        /// <param name="callbackMethod">callback method to be called on changes  (see DataContextUser.OnCanvasUpdated)</param>
        /// <param name="callbackObj">object containing the call back method; niul
        /// of omitted means that the callback object is the canvas itself</param>
        void subscribe( string @namespace, string callbackMethod, object callbackObj = null );

        /// <summary>
        /// Must be called with the same namespace, callback method and callback object that were
        /// passed to subscribe; the parameters mirror subscribe.
        /// </summary>
        void unsubscribe( 
               string @namespace, string callbackMethod,
               object callbackObj = null );
   }
}
