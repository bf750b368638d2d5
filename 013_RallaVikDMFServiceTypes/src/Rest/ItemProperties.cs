/*
 * A string-keyed property bag that implements IDictionary by forwarding each member to a private
 * Dictionary, plus lookup helpers. TryGetStringValue reads a top-level string.
 * TryGetSPPropertyValue walks slash-separated paths through nested dictionaries or Json.NET
 * objects, and Id builds on that path lookup.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;

namespace RallaVik.DMF.ServiceTypes.Rest
{
    public class ItemProperties : RestObject, IDictionary<string, object>
    {
        /// <summary>
        /// Uses the default Dictionary comparer, so top-level keys match case-sensitively; Add with
        /// an existing key throws ArgumentException, and the indexer getter throws
        /// KeyNotFoundException for a missing key.
        /// </summary>
        private readonly IDictionary<string, object> _p = new Dictionary<string, object>();

        public IEnumerator<KeyValuePair<string, object>> GetEnumerator()
        {
            return _p.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return ((System.Collections.IEnumerable)this._p).GetEnumerator();
        }

        public void Add(KeyValuePair<string, object> item)
        {
            _p.Add(item);
        }

        public void Clear()
        {
            _p.Clear();
        }

        public bool Contains(KeyValuePair<string, object> item)
        {
            return _p.Contains(item);
        }

        public void CopyTo(KeyValuePair<string, object>[] array, int arrayIndex)
        {
            _p.CopyTo(array, arrayIndex);
        }

        public bool Remove(KeyValuePair<string, object> item)
        {
            return _p.Remove(item);
        }

        public int Count => _p.Count;

        public bool IsReadOnly => _p.IsReadOnly;

        public bool ContainsKey(string key)
        {
            return _p.ContainsKey(key);
        }

        public void Add(string key, object value)
        {
            _p.Add(key, value);
        }

        public bool Remove(string key)
        {
            return _p.Remove(key);
        }

        public bool TryGetValue(string key, out object value)
        {
            return _p.TryGetValue(key, out value);
        }

        public bool TryGetStringValue(string key, out string strValue)
        {
            if (!_p.TryGetValue(key, out var value))
            {
                strValue = null;
                return false;
            }

            // A key that is present but holds no string, such as a number or a JValue, also yields
            // false.
            var stringValue = value as string;
            if (stringValue == null)
            {
                strValue = null;
                return false;
            }
            strValue = stringValue;
            return true;
        }

        public object this[string key]
        {
            get => _p[key];
            set => _p[key] = value;
        }

        /// <summary>
        /// The value at a '/'-separated path into nested objects ("ParentList/Id"), or null when a step is missing.
        /// </summary>
        public object TryGetSPPropertyValue(string path)
        {
            object value = this;
            foreach (var name in path.Split('/'))
            {
                // Dictionary steps match case-sensitively, but JObject steps ignore case; e.g. for
                // ParentList/Id, ParentList must match exactly, and then id or ID is also found
                // inside a JObject.
                if (value is IDictionary<string, object> properties) value = properties.TryGetValue(name, out var v) ? v : null;
                else if (value is JObject json) value = json.GetValue(name, StringComparison.OrdinalIgnoreCase);
                else return null;
                // A missing member, or a step that lands on a value that is neither a dictionary
                // nor a JObject, ends the walk with null.
                if (value == null) return null;
            }
            // Only a final JValue is unwrapped to its plain .NET value; JObjects and other values
            // come back as they are.
            return value is JValue jValue ? jValue.Value : value;
        }

        /// <summary>The item's unique id (its UniqueId field), empty when it has none.</summary>
        public Guid Id => Guid.TryParse(TryGetSPPropertyValue("UniqueId")?.ToString(), out var id) ? id : Guid.Empty;

        public ICollection<string> Keys => _p.Keys;

        public ICollection<object> Values => _p.Values;
    }
}
