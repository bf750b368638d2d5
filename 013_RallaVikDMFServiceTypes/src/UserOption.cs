/*
 * Describes single user options and loads, converts and stores them. UserOptionAttribute supplies
 * a name, default value, description key, category and index. UserOption<T> copies these and reads
 * its value through RegistryUtils, which also reports the policy flag. An optional configuration
 * value can replace a value that is not set by policy. Stored values are converted to T, with
 * EnumOptionParser handling enums, and any failure falls back to the default. Update writes the
 * value back in a form chosen by its type. Equality compares names only.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.Serialization;

namespace RallaVik.DMF.ServiceTypes
{
    [AttributeUsage(AttributeTargets.Property)]
    [DataContract]
    public class UserOptionAttribute : Attribute
    {
        [DataMember]
        public string Name { get; set; }
        [DataMember]
        public object DefaultValue { get; set; }
        [DataMember]
        public string DescriptionResourceKey { get; set; }
        [DataMember]
        public UserOptionCategory Category { get; set; }
        [DataMember]
        public int Index { get; set; }

        /// <summary>
        /// Category and Index stay at their defaults here and can be set as named properties where
        /// the attribute is applied.
        /// </summary>
        public UserOptionAttribute(string name, object defaultValue, string descriptionResourceKey = "")
        {
            Name = name;
            DefaultValue = defaultValue;
            DescriptionResourceKey = descriptionResourceKey;                        
        }
    }


    internal static partial class EnumOptionParser
    {
        /// <summary>
        /// Each entry is both the lookup key for its enum type and that type's fallback value.
        /// </summary>
        private static readonly List<Enum> s_defaultEnumValues = new List<Enum>()
        {
            TraceLevel.Exception,
            PredictiveFilingLevel.Manual,
            SaveAttachmentsOption.SaveCompleteMessage,
            PredictiveFilingType.TrackingTag,
            ProfilingOption.AllRequiredAndOptionalProperties,
            DisplayFoldersInFileListOption.DeterminedByView,
            MaxFileUploadExceededBehaviourType.Warning,
        };

        internal static T ToEnumValue<T>(string stringValue)
        {
            var type = typeof(T);

            foreach(var value in s_defaultEnumValues) 
            {
                var valueType = value.GetType();

                // An enum type missing from the list gets default(T), whatever the string says.
                if (valueType == type)
                    return EnumParse<T>(valueType, stringValue, (T) (object) value);
            }

            return default(T);                  
        }

        private static T EnumParse<T>(Type enumType,string value, T defaultValue)
        {
            try
            {
                // Empty or whitespace text returns the fallback without trying to parse.
                if (string.IsNullOrWhiteSpace(value))
                    return defaultValue;

                // Parsing ignores case and also accepts numeric text, so IsDefined is what turns
                // an unnamed number such as "99" into the fallback.
                var parsedValue = (T)Enum.Parse(enumType, value, true);
                return Enum.IsDefined(enumType, parsedValue)
                    ? parsedValue
                    : defaultValue;
            }
            catch
            {
                return defaultValue;
            }
        }
    }

    [DataContract]
    public class UserOption<T> : IUserOption, IEquatable<IUserOption>, INotifyPropertyChanged
    {
        private T _value;
        
        [DataMember]
        private T _defaultValue;
        [DataMember]
        private string _registrySettingName;
        [DataMember]
        private bool _policySet;

        public event PropertyChangedEventHandler PropertyChanged;

        [DataMember]
        public UserOptionCategory Category { get; set; }
        [DataMember]
        public string DescriptionResourceKey { get; set; }
        [DataMember]
        public int Index { get; set; }
        [DataMember]
        public string Name
        {
            get => _registrySettingName;
            set => _registrySettingName = value;
        }
        [DataMember]
        public bool Policy 
        {
            get => _policySet;
            set => _policySet = value;
        }
        [DataMember]
        public T Value 
        {
            get => _value;
            set
            {
                _value = value;
                // This fires on every set, even with an equal value. Init assigns _value directly,
                // so Reload raises no event.
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Value"));
            }
        }
        [DataMember]
        public object ValueObject 
        {
            get => Value;
            // The cast throws InvalidCastException when the object is not a T, for example a boxed
            // int on a UserOption<long>.
            set => Value = (T)value;
        }
        public bool PolicySet 
        {
            get => _policySet; 
            private set => _policySet = value; 
        }
        public object DefaultValue => _defaultValue;

        public UserOption(UserOptionAttribute optionInfo, object configurationValue = null)
        {
            // The attribute default must box exactly T; an int 0 given for a long option makes
            // this cast throw from the constructor.
            T defaultValue = optionInfo.DefaultValue == null ? default : (T) optionInfo.DefaultValue;

            Category = optionInfo.Category;
            DescriptionResourceKey = optionInfo.DescriptionResourceKey;
            Index = optionInfo.Index;
            _defaultValue = defaultValue;
            _registrySettingName = optionInfo.Name;

            if(configurationValue != null)
                Init(configurationValue);
            else
                Init();
        }

        public void Update()
        {
            switch (_value)
            {
                case bool b:
                    // A bool is stored as its hash code, 1 or 0, and an int as its decimal text.
                    RegistryUtils.SetSetting(_registrySettingName, b.GetHashCode()); break;
                case int i:
                    RegistryUtils.SetSetting(_registrySettingName, _value.ToString()); break;
                default:
                    if (typeof(T).IsEnum)
                        RegistryUtils.SetSetting(_registrySettingName, EnumOptionParser.ToRegValue(_value));
                    else
                        RegistryUtils.SetSetting(_registrySettingName, _value);
                    break;
            }
        }

        public void Reload()
        {
            Init();
        }

        public void Reload(object configurationValue)
        {
            Init(configurationValue);
        }

        private void Init()
        {
            // GetSetting fills _policySet through its out parameter.
            _value = GetTypeConvertedOrDefaultValue(RegistryUtils.GetSetting(_registrySettingName, out _policySet));
        }

        private void Init(object configurationValue)
        {
            var settingValue = GetTypeConvertedOrDefaultValue(RegistryUtils.GetSetting(_registrySettingName, out _policySet));
            
            // Precedence: a registry policy wins, otherwise a non-null configuration value wins
            // and is marked as policy, otherwise the plain registry value is used.
            if(_policySet == false && configurationValue != null) 
            {
                _value = GetTypeConvertedOrDefaultValue(configurationValue);
                _policySet = true;
            }
            else
            {
                _value = settingValue;
            }
        }

        private T GetTypeConvertedOrDefaultValue(object settingValue)
        {
            try
            {
                var stringValue = settingValue?.ToString();

                if (settingValue == null)
                    return _defaultValue;
                // For int options, text that does not parse as an int returns the default before
                // any conversion is tried, so "abc" gives the default and "12" gives 12.
                if (_defaultValue is int && !int.TryParse(stringValue, out var _))
                    return _defaultValue;

                var t = typeof(T);

                // Any other type goes through Convert.ChangeType: an int 1 for a bool option gives
                // true, while text such as "yes" throws and the catch returns the default.
                return t.IsEnum
                    ? EnumOptionParser.ToEnumValue<T>(stringValue)
                    : (T)Convert.ChangeType(settingValue, t);
            }
            catch
            {
                return _defaultValue;
            }
        }

        public bool Equals(IUserOption other)
        {
            // The comparison ignores case, and a null other compares with null, which gives false.
            return Name.Equals(other?.Name, StringComparison.OrdinalIgnoreCase);
        }
    }
}
