/*
 * Keeps a canvas's string values in nested dictionaries, by namespace and then by key, and records
 * which namespaces changed since the last publication. Write and Remove mark a namespace only when
 * something really changes. PublishChanges takes and clears that record, then invokes each
 * subscription on a changed namespace through its own executor. DataContextComFacade serves one
 * author and turns its optional namespace argument into a name before delegating. The _namespaces
 * lock guards the values and the change record, the _subscriptions lock guards subscriptions, and
 * callbacks run with neither lock held.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using dramevel.nw.nwbc.extension_api.datacontext;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.api.windowexternal;
using dramevel.nw.nwbc.runtime.implementation.datacontext.com_facade;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.runtime.implementation.datacontext.core
{
    /// <summary>
    /// The data context of a main canvas: values by namespace and key that its page, its side panel and plug-ins
    /// share. Subscribers of a namespace are called back (each for its own author) when values there changed and
    /// the changes are published, or when an XML snapshot is loaded.
    /// </summary>
    public class DataContextInternal : IDataContextInternal
    {
        /// <summary>
        /// Maps namespace, then key, to entry. A null namespace is always stored and looked up as
        /// the empty string. Locking this dictionary also guards _changedNamespaces.
        /// </summary>
        private readonly Dictionary<string, Dictionary<string, DataContextEntry>> _namespaces = new Dictionary<string, Dictionary<string, DataContextEntry>>();
        private readonly List<Subscription> _subscriptions = new List<Subscription>();
        private readonly HashSet<string> _changedNamespaces = new HashSet<string>();

        /// <summary>
        /// Stands for one Subscribe call. Repeated subscriptions are kept side by side, so each one
        /// is called on every publication, and a single Unsubscribe removes them all.
        /// </summary>
        private sealed class Subscription
        {
            public string Namespace;
            public string Method;
            public object CallbackObj;
            public Author Author;
            public CallbackExecutor Executor;
        }

        public event EventHandler AsyncRefreshEvent;

        public string NamespaceAppData => "dramevel.nwbc.appData";

        public string NamespaceNode => "dramevel.nwbc.node";

        public IDataContext GetComFacade(Author author, CallbackExecutor callbackExecutor) => new DataContextComFacade(this, author, callbackExecutor);

        /// <summary>The canvas shows <paramref name="node"/> now: the node namespace describes it; the application data starts empty when asked.</summary>
        public void SetCanvasNode(Node node, string url, bool clearAppData, IntPtr canvasHwnd)
        {
            lock (_namespaces)
            {
                // Removing the application data records no change for it, and nothing is published
                // here. The writes below mark the node namespace only where values differ, and
                // subscribers hear of them at the next PublishChanges.
                if (clearAppData)
                {
                    _namespaces.Remove(NamespaceAppData);
                }
                Write(NamespaceNode, "id", node?.Id);
                Write(NamespaceNode, "title", node?.DisplayName);
                Write(NamespaceNode, "url", url);
                // The handle is stored as its decimal 64-bit value, e.g. 0x1A2B becomes "6699".
                Write(NamespaceNode, "hwnd", canvasHwnd.ToInt64().ToString());
            }
        }

        public DataContextEntry Read(string nameSpace, string key)
        {
            lock (_namespaces)
            {
                // Returns the stored entry itself, so setting its value directly marks no change.
                // A missing namespace or key gives null, and a null key throws once the namespace
                // exists.
                return _namespaces.TryGetValue(nameSpace ?? "", out var values) && values.TryGetValue(key, out var entry) ? entry : null;
            }
        }

        public DataContextEntry Write(string nameSpace, string key, string value)
        {
            lock (_namespaces)
            {
                nameSpace = nameSpace ?? "";
                if (!_namespaces.TryGetValue(nameSpace, out var values))
                {
                    _namespaces[nameSpace] = values = new Dictionary<string, DataContextEntry>();
                }
                if (!values.TryGetValue(key, out var entry))
                {
                    values[key] = entry = new DataContextEntry();
                }
                // Uses ordinal string equality. Writing the same value again marks nothing, and a
                // new key written with null creates an entry without marking its namespace.
                if (entry.value != value)
                {
                    entry.value = value;
                    _changedNamespaces.Add(nameSpace);
                }
                return entry;
            }
        }

        public void Remove(string nameSpace, string key)
        {
            lock (_namespaces)
            {
                // Only removing a key that exists marks the namespace. A namespace emptied this
                // way stays in ListNamespaces with no keys.
                if (_namespaces.TryGetValue(nameSpace ?? "", out var values) && values.Remove(key))
                {
                    _changedNamespaces.Add(nameSpace ?? "");
                }
            }
        }

        public List<string> ListNamespaces()
        {
            lock (_namespaces)
            {
                return _namespaces.Keys.ToList();
            }
        }

        public List<string> ListKeys(string nameSpace)
        {
            lock (_namespaces)
            {
                return _namespaces.TryGetValue(nameSpace ?? "", out var values) ? values.Keys.ToList() : new List<string>();
            }
        }

        public void Subscribe(Author author, CallbackExecutor executor, string nameSpace, string callbackMethod, object callbackObj)
        {
            lock (_subscriptions)
            {
                _subscriptions.Add(new Subscription { Namespace = nameSpace, Method = callbackMethod, CallbackObj = callbackObj, Author = author, Executor = executor });
            }
        }

        public void Unsubscribe(Author author, string nameSpace, string callbackMethod, object callbackObj)
        {
            lock (_subscriptions)
            {
                // Removes every subscription of this author that matches namespace, method and
                // object. The object is compared with object.Equals, so two nulls match; finding
                // no match is not an error.
                _subscriptions.RemoveAll(s => s.Author == author && s.Namespace == nameSpace && s.Method == callbackMethod && Equals(s.CallbackObj, callbackObj));
            }
        }

        /// <summary>Calls back the subscribers of the namespaces changed since the last publication.</summary>
        public void PublishChanges()
        {
            string[] changed;
            lock (_namespaces)
            {
                // The change record is taken and cleared together under the value lock. Writes
                // made while callbacks run are therefore kept for the next publication, neither
                // lost nor delivered twice.
                changed = _changedNamespaces.ToArray();
                _changedNamespaces.Clear();
            }
            Subscription[] subscribers;
            lock (_subscriptions)
            {
                // Matching subscriptions are copied so that callbacks can subscribe or unsubscribe
                // freely. Changed names are never null, so a subscription made with a null
                // namespace is never called.
                subscribers = _subscriptions.Where(s => changed.Contains(s.Namespace)).ToArray();
            }
            foreach (Subscription s in subscribers)
            {
                try
                {
                    // Callbacks run outside both locks, so they may read and write the context. A
                    // subscription without an executor is skipped.
                    s.Executor?.Invoke(s.CallbackObj, s.Method, s.Author);
                }
                catch (Exception e)
                {
                    // A failing callback is logged, and the remaining callbacks still run.
                    Log.LogException(e, "Data context callback failed: " + s.Method);
                }
            }
        }

        public void RequestAsyncRefresh()
        {
            AsyncRefreshEvent?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>All values: &lt;DataContext&gt;&lt;Namespace name=".."&gt;&lt;Entry key=".." dataType=".."&gt;value&lt;/Entry&gt;...</summary>
        public string ToXml(Author author)
        {
            lock (_namespaces)
            {
                // Null values and data types are written as empty strings, so after a FromXml
                // round trip they read back as "" rather than null.
                return new XElement("DataContext",
                    _namespaces.Select(ns => new XElement("Namespace", new XAttribute("name", ns.Key),
                        ns.Value.Select(e => new XElement("Entry", new XAttribute("key", e.Key), new XAttribute("dataType", e.Value.dataType ?? ""), e.Value.value ?? ""))))).ToString(SaveOptions.DisableFormatting);
            }
        }

        /// <summary>Loads a snapshot of <see cref="ToXml"/> (replacing or merging into the values) and publishes it.</summary>
        public void FromXml(Author author, string xml, bool mergeWithExisting)
        {
            // The XML is parsed before the lock is taken, so malformed XML throws without touching
            // the values.
            XElement root = XElement.Parse(xml);
            lock (_namespaces)
            {
                if (!mergeWithExisting)
                {
                    // Without merging, every namespace present is marked changed before clearing,
                    // so subscribers of namespaces the snapshot lacks are called back too.
                    _changedNamespaces.UnionWith(_namespaces.Keys);
                    _namespaces.Clear();
                }
                foreach (XElement ns in root.Elements("Namespace"))
                {
                    foreach (XElement entry in ns.Elements("Entry"))
                    {
                        // Write creates missing namespaces and keys and marks only differing
                        // values; dataType is then set on the returned entry and marks nothing. A
                        // missing name attribute lands in the empty namespace, and a missing key
                        // attribute throws.
                        Write((string)ns.Attribute("name"), (string)entry.Attribute("key"), entry.Value).dataType = (string)entry.Attribute("dataType");
                    }
                }
            }
            Log.Verbose("Data context loaded by ", author, ", merge=", mergeWithExisting);
            // Runs after the lock is released, and also delivers changes that were recorded before
            // this load.
            PublishChanges();
        }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class DataContextEntry : IDataContextEntry
    {
        public string value { get; set; }

        public string dataType { get; set; }
    }
}

namespace dramevel.nw.nwbc.runtime.implementation.datacontext.com_facade
{
    using dramevel.nw.nwbc.runtime.implementation.datacontext.core;

    /// <summary>
    /// A data context as one author (a page, a side panel, a plug-in) sees it through <see cref="IDataContext"/>: its
    /// reads and writes go to the application data namespace unless a namespace is named; its subscriptions are
    /// called back through its own executor.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class DataContextComFacade : IDataContext
    {
        private readonly DataContextInternal _context;
        private readonly Author _author;
        private readonly CallbackExecutor _callbackExecutor;

        public DataContextComFacade(DataContextInternal context, Author author, CallbackExecutor callbackExecutor)
        {
            _context = context;
            _author = author;
            _callbackExecutor = callbackExecutor;
        }

        /// <summary>
        /// An ImmutableArray is joined with dots, e.g. items "a", "b", "c" give "a.b.c". A string
        /// is used as is, and null or any other type means the application data namespace.
        /// </summary>
        private string NamespaceOf(object nameSpace) =>
            nameSpace is ImmutableArray array ? string.Join(".", Enumerable.Range(0, array.count).Select(i => array.at(i))) : nameSpace as string ?? _context.NamespaceAppData;

        public string read(string name, object @namespace = null, object namespaceReadKey = null) => _context.Read(NamespaceOf(@namespace), name)?.value;

        public IDataContextEntry write(string key, string value, object @namespace = null, object namespaceWriteKey = null, object namespaceReadKey = null) =>
            _context.Write(NamespaceOf(@namespace), key, value);

        public void remove(string key, object @namespace = null, object namespaceWriteKey = null) => _context.Remove(NamespaceOf(@namespace), key);

        public void publishChanges() => _context.PublishChanges();

        public IDataContextEntry entry(string name, object @namespace = null, object namespaceReadKey = null, object namespaceWriteKey = null) =>
            _context.Read(NamespaceOf(@namespace), name);

        public ImmutableArray listNamespaces() => new ImmutableArrayImpl(_context.ListNamespaces());

        /// <summary>
        /// Unlike the other members, this one passes the namespace on without NamespaceOf, so null
        /// lists the empty-string namespace, not the application data one.
        /// </summary>
        public ImmutableArray listKeys(string @namespace, object namespaceReadKey = null) => new ImmutableArrayImpl(_context.ListKeys(@namespace));

        public void asyncRefresh() => _context.RequestAsyncRefresh();

        public string toXml() => _context.ToXml(_author);

        public void fromXml(string xml, bool mergeWithExisting) => _context.FromXml(_author, xml, mergeWithExisting);

        /// <summary>
        /// Callbacks for this subscription go through the executor this facade was created with.
        /// </summary>
        public void subscribe(string @namespace, string callbackMethod, object callbackObj = null) =>
            _context.Subscribe(_author, _callbackExecutor, @namespace, callbackMethod, callbackObj);

        public void unsubscribe(string @namespace, string callbackMethod, object callbackObj = null) =>
            _context.Unsubscribe(_author, @namespace, callbackMethod, callbackObj);

        public void Dispose()
        {
        }
    }
}
