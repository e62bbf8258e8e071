/*
 * Groups values under keys by keeping one List per key in a private dictionary. Add creates a
 * key's list on its first value and appends afterwards, so a key maps to every value added for it,
 * duplicates included, in the order they were added.
 */
using System.Collections.Generic;

namespace dramevel.nw.nwbc.core.implementation.DataStructures
{
    /// <summary>
    /// A dictionary that holds a list of values per key.
    /// </summary>
    public class MultiMap<TKey, TValue>
    {
        private readonly Dictionary<TKey, List<TValue>> _map = new Dictionary<TKey, List<TValue>>();

        public IList<TValue> this[TKey key]
        {
            // Throws KeyNotFoundException for a key never added. The list returned is the stored
            // one, so changes made through it change the map.
            get { return _map[key]; }
        }

        public ICollection<TKey> Keys
        {
            get { return _map.Keys; }
        }

        public void Add(TKey key, TValue value)
        {
            List<TValue> values;
            if (!_map.TryGetValue(key, out values))
            {
                values = new List<TValue>();
                _map.Add(key, values);
            }
            values.Add(value);
        }

        public bool ContainsKey(TKey key)
        {
            return _map.ContainsKey(key);
        }

        public bool ContainsValue(TValue value)
        {
            foreach (List<TValue> values in _map.Values)
            {
                if (values.Contains(value))
                {
                    return true;
                }
            }
            return false;
        }

        public bool Remove(TKey key)
        {
            return _map.Remove(key);
        }

        public void Clear()
        {
            _map.Clear();
        }
    }
}
