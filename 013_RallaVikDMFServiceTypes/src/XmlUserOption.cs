/*
 * A typed user setting saved as one XML file per name in the folder returned by
 * RegistryUtils.GetStoreFolder. The constructor records the default and the file path and loads at
 * once. Reload reads the file again, Value is read and set in memory, and Update writes the
 * current value back with DataContractSerializer. Nothing is saved until Update is called.
 */
using System.IO;
using System.Runtime.Serialization;
using System.Xml;

namespace RallaVik.DMF.ServiceTypes
{
    [DataContract]
    public class XmlUserOption<T>
    {
        private T _Value = default;

        [DataMember] private T _DefaultValue;
        [DataMember] private string _PersistFileName;

        public XmlUserOption(string name, T defaultvalue)
        {
            _DefaultValue = defaultvalue;
            _PersistFileName = Path.Combine(RegistryUtils.GetStoreFolder(), name + ".xml");
            Init();
        }

        public void Update()
        {
            try
            {
                // A null value is never written, so a file holding an earlier value stays; any
                // write error is swallowed.
                if (_Value is not null)
                {
                    var options = new DataContractSerializer(typeof(T));
                    using var stream = new FileStream(_PersistFileName, FileMode.Create, FileAccess.ReadWrite);
                    options.WriteObject(stream, _Value);
                }
            }
            catch
            {
                // ignored
            }
        }

        public void Reload()
        {
            Init();
        }

        private void Init()
        {
            try
            {
                // A missing file, or any exception while reading or converting, leaves Value at
                // the default.
                if (File.Exists(_PersistFileName))
                {
                    var options = new DataContractSerializer(typeof(T));
                    using (var stream = new FileStream(_PersistFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite))
                    {
                        var o = options.ReadObject(XmlReader.Create(stream));
                        _Value = GetTypeConvertedOrDefaultValue(o);
                    }
                }
                else
                {
                    _Value = _DefaultValue;
                }
            }
            catch
            {
                _Value = _DefaultValue;
            }
        }

        private T GetTypeConvertedOrDefaultValue(object settingValue)
        {
            try
            {
                // For an int default, a stored 0 counts as unset: with default 30 and a file
                // holding 0, Value becomes 30, so an int setting cannot be kept as 0.
                if (settingValue == null
                    || (_DefaultValue is int && int.Parse(settingValue.ToString()) == 0))
                {
                    return _DefaultValue;
                }

                return (T)System.Convert.ChangeType(settingValue, typeof(T));
            }
            catch
            {
                return _DefaultValue;
            }
        }

        [DataMember]
        public T Value
        {
            get => _Value;
            set => _Value = value;
        }
    }
}
