/*
 * Keeps one setting of type T in its own JSON file and exposes it through Value. The constructor
 * builds the file path from the store folder and the option name, then loads at once, so Value is
 * ready right after construction. Update writes Value back and Reload reads the file again. Every
 * load failure falls back to the default given at construction.
 */
using System;
using System.IO;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using static RallaVik.DMF.ServiceTypes.JsonSerializer;

namespace RallaVik.DMF.ServiceTypes
{
    /// <summary>
    /// Json User Option should be used for properties which are collection type or not supported by RegistryUserOption
    /// </summary>
    [DataContract]
    public class JsonUserOption<T>
    {
        [DataMember]
        public T Value { get; set; }

        [DataMember]
        private readonly T _defaultValue;

        [DataMember]
        private readonly string _localFilePath;

        /// <summary>
        /// The fallback here is default(T): null for reference types, zero for numbers.
        /// </summary>
        public JsonUserOption(string name) : this(name, default)
        {
        }

        public JsonUserOption(string name, T defaultValue)
        {
            _defaultValue = defaultValue;
            // An option named Columns is stored as Columns.json in the folder that
            // RegistryUtils.GetStoreFolder returns. Two options with the same name share one file.
            _localFilePath = Path.Combine(RegistryUtils.GetStoreFolder(), name + ".json");
            Init();
        }

        public void Update()
        {
            // A null Value is not written, so the file keeps its earlier content and a later
            // Reload brings that content back.
            if (Value == null)
            {
                return;
            }
            TrySerializeToFile(_localFilePath, Value);
        }

        public void Reload()
        {
            Init();
        }

        private void Init()
        {
            try
            {
                // Uses the default when the file is missing, unreadable or decodes to null.
                Value = TryDeserializeFromFile<T>(_localFilePath, out var result)
                       ? GetTypeConvertedOrDefaultValue(result)
                       : _defaultValue;
            }
            catch
            {
                Value = _defaultValue;
            }
        }

        private T GetTypeConvertedOrDefaultValue(object settingValue)
        {
            try
            {
                // Convert.ChangeType passes the value through when its runtime type is exactly T,
                // and converts IConvertible values such as numbers. If the cast fails, the default
                // is returned instead.
                return (T)Convert.ChangeType(settingValue, typeof(T));
            }
            catch
            {
                return _defaultValue;
            }
        }
    }
}
