// Stand-in of the CAD host's API: a drawing dictionary (named XRecord values: strings, integers and sub-dictionaries).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Topomatic.Dwg
{
    /// <summary>Named values kept in insertion order; a value is a String, an Integer or a nested <see cref="DwgDictionary"/>.</summary>
    public class DwgDictionary : IEnumerable<KeyValuePair<string, object>>
    {
        private readonly List<KeyValuePair<string, object>> _items = new List<KeyValuePair<string, object>>();

        public int Count
        {
            get { return _items.Count; }
        }

        public IEnumerable<string> Keys
        {
            get { return _items.Select(item => item.Key).ToList(); }
        }

        /// <summary>The value stored under the key, or Nothing.</summary>
        public object this[string key]
        {
            get
            {
                int index = IndexOf(key);
                return index < 0 ? null : _items[index].Value;
            }
        }

        public bool ContainsKey(string key)
        {
            return IndexOf(key) >= 0;
        }

        public void SetString(string key, string value)
        {
            Set(key, value ?? string.Empty);
        }

        public string GetString(string key, string defaultValue)
        {
            return this[key] is string s ? s : defaultValue;
        }

        public void SetInteger(string key, int value)
        {
            Set(key, value);
        }

        public int GetInteger(string key, int defaultValue)
        {
            return this[key] is int i ? i : defaultValue;
        }

        /// <summary>Returns the sub-dictionary under the key, creating it (in place of any other value) when there is none.</summary>
        public DwgDictionary AddDictionary(string key)
        {
            if (this[key] is DwgDictionary existing) return existing;
            var dictionary = new DwgDictionary();
            Set(key, dictionary);
            return dictionary;
        }

        /// <summary>The sub-dictionary under the key, or Nothing.</summary>
        public DwgDictionary GetDictionary(string key)
        {
            return this[key] as DwgDictionary;
        }

        public void Remove(string key)
        {
            int index = IndexOf(key);
            if (index >= 0) _items.RemoveAt(index);
        }

        public IEnumerator<KeyValuePair<string, object>> GetEnumerator()
        {
            return _items.ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <summary>Replaces the content by a deep copy of the other dictionary.</summary>
        internal void AssignFrom(DwgDictionary source)
        {
            _items.Clear();
            foreach (var item in source._items)
            {
                object value = item.Value;
                if (value is DwgDictionary d)
                {
                    var copy = new DwgDictionary();
                    copy.AssignFrom(d);
                    value = copy;
                }
                _items.Add(new KeyValuePair<string, object>(item.Key, value));
            }
        }

        private void Set(string key, object value)
        {
            if (key == null) throw new ArgumentNullException(nameof(key));
            int index = IndexOf(key);
            var item = new KeyValuePair<string, object>(key, value);
            if (index >= 0) _items[index] = item; else _items.Add(item);
        }

        private int IndexOf(string key)
        {
            if (key == null) return -1;
            for (int i = 0; i < _items.Count; i++)
                if (string.Equals(_items[i].Key, key, StringComparison.Ordinal)) return i;
            return -1;
        }
    }
}
