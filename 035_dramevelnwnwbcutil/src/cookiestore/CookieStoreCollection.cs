namespace dramevel.nw.nwbc.util.cookiestore
{
    using System.Collections.Generic;

    /// <summary>
    /// The cookie stores of all connections, by store id.
    /// </summary>
    public class CookieStoreCollection
    {
        private readonly Dictionary<string, CookieStore> _stores = new Dictionary<string, CookieStore>();

        /// <summary>The store with this id, or null.</summary>
        public ICookieStore GetCookieStore(string id)
        {
            return Find(id);
        }

        /// <summary>The store with this id for internal access, or null.</summary>
        public ICookieStoreInternal GetCookieStoreInternal(string id)
        {
            return Find(id);
        }

        /// <summary>Adds the store; a store with the same id is replaced.</summary>
        public void AddCookieStore(CookieStore store)
        {
            lock (_stores)
            {
                _stores[store.Id] = store;
            }
        }

        public void Remove(string id)
        {
            lock (_stores)
            {
                _stores.Remove(id);
            }
        }

        /// <summary>Gives the store <paramref name="oldId"/> the id <paramref name="newId"/>; false when there is no such store or the new id is taken.</summary>
        public bool ChangeId(string oldId, string newId)
        {
            lock (_stores)
            {
                CookieStore store;
                if (oldId == null || newId == null || !_stores.TryGetValue(oldId, out store) || _stores.ContainsKey(newId))
                {
                    return false;
                }
                _stores.Remove(oldId);
                store.Id = newId;
                _stores[newId] = store;
                return true;
            }
        }

        private CookieStore Find(string id)
        {
            if (id == null)
            {
                return null;
            }
            lock (_stores)
            {
                CookieStore store;
                return _stores.TryGetValue(id, out store) ? store : null;
            }
        }
    }
}
