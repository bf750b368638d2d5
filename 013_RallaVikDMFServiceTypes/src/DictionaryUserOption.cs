/*
 * Holds string-keyed option values of type T plus a separate set of policy values, both read
 * through RegistryUtils under one registry key name. Init loads both dictionaries at construction
 * and on Reload. It converts each raw entry to T and falls back to the defaults when nothing is
 * stored or a conversion fails. Lookups check PolicyValues before Values, and Update writes only
 * Values back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace RallaVik.DMF.ServiceTypes
{
    [DataContract]
    public class DictionaryUserOption<T>
    {        
        [DataMember]
        private Dictionary<string, T> _defaultValues;
        [DataMember]
        private string _registryKeyName;

        [DataMember]
        public Dictionary<string, T> Values { get; set; }
        [DataMember]
        public Dictionary<string, T> PolicyValues { get; set; }
        
        public DictionaryUserOption(string name, IDictionary<string, T> defaultValues) : this(name)
        {
            // The chained constructor has already run Init with empty defaults, so the given
            // defaults are copied with case-insensitive keys and Init runs again for them to take
            // effect.
            _defaultValues = new Dictionary<string, T>(defaultValues, StringComparer.OrdinalIgnoreCase);
            _registryKeyName = name;
            Init();
        }

        public DictionaryUserOption(string name)
        {
            _defaultValues = new Dictionary<string, T>(StringComparer.OrdinalIgnoreCase);
            _registryKeyName = name;
            Init();
        }

        public void Update()
        {
            // This is true only when T is bool, and each value is then stored as its hash code: 1
            // for true, 0 for false.
            if (Values is Dictionary<string, bool>)
                RegistryUtils.SetDictionarySettings(
                    _registryKeyName, 
                    Values.ToDictionary(kvp => kvp.Key, kvp => (object)kvp.Value.GetHashCode())
                );
            else
                RegistryUtils.SetDictionarySettings(
                    _registryKeyName,
                    Values.ToDictionary(kvp => kvp.Key, kvp => (object)kvp.Value)
                );
        }

        public void Reload()
        {
            Init();
        }

        public void MergeValues(IDictionary<string, T> values)
        {
            Values =
                Values
                .Concat(values)
                .GroupBy(g => g.Key, StringComparer.OrdinalIgnoreCase)
                .ToDictionary(g => g.Key, g => g.Last().Value, StringComparer.OrdinalIgnoreCase);
        }

        public void MergePolicies(IDictionary<string, T> policies)
        {
            PolicyValues =
                PolicyValues
                .Concat(policies)
                .GroupBy(g => g.Key, StringComparer.OrdinalIgnoreCase)
                .ToDictionary(g => g.Key, g => g.First().Value, StringComparer.OrdinalIgnoreCase);
        }

        public bool TryGetValue(string key, out (T Data, bool IsPolicy) result)
        {
            result = (default, false);

            // Policy is checked first and sets IsPolicy; a miss leaves Data at default(T) before
            // Values is tried.
            if(PolicyValues.TryGetValue(key, out result.Data))
            {
                result.IsPolicy = true; 
                return true;
            }

            if (Values.TryGetValue(key, out result.Data))
                return true;

            return false;
        }

        public T GetValue(string key)
        {
            if (TryGetValue(key, out var result))
                return result.Data;

            return default;
        }

        public bool ContainsKey(string key)
        {
            return PolicyValues.ContainsKey(key) || Values.ContainsKey(key);
        }

        private void Init()
        {
            Values = GetTypeConvertedOrDefaultValues(RegistryUtils.GetDictionarySettings(_registryKeyName));
            // Policy values are copied into a new dictionary. That copy ignores case in its keys,
            // like Values.
            PolicyValues = new Dictionary<string, T>(GetTypeConvertedOrDefaultValues(RegistryUtils.GetPolicyDictionarySettings(_registryKeyName)), StringComparer.OrdinalIgnoreCase);
        }

        private Dictionary<string, T> GetTypeConvertedOrDefaultValues(IDictionary<string, object> settingValues)
        {
            try
            {
                // One entry that fails to convert throws here and makes the whole dictionary fall
                // back to the defaults.
                return settingValues == null ? _defaultValues : settingValues.ToDictionary(kvp => kvp.Key, kvp => ConvertValue(kvp.Value), StringComparer.OrdinalIgnoreCase);
            }
            catch
            {
                return _defaultValues;
            }
        }

        private T ConvertValue(object value)
        {
            if(value is string && typeof(T) == typeof(bool)) 
            {
                var boolValue = (string) value;
                // Text such as "True" is parsed; any other text is true only when it is exactly
                // "1", which matches what Update writes.
                return bool.TryParse(boolValue, out var result) ? (T)(object)result : (T)(object)string.Equals(boolValue,"1");
            }

            // Non-text values go through Convert.ChangeType, so an int 1 becomes true for a bool
            // option.
            return (T)Convert.ChangeType(value, typeof(T));
        }
    }
}
