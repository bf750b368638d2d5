/*
 * Holds one save-path setting as three strings, ObjectType, InternalName and Value, in a
 * DataContract class. Each setter stores its value first and then raises PropertyChanged with the
 * property name, so handlers read the new value. ToString formats all three values into one line.
 */
using System;
using System.ComponentModel;
using System.Runtime.Serialization;
using RallaVik.DMF.Extensibility.Outlook;

namespace RallaVik.DMF.Outlook.Rules.Workflow
{
    [DataContract]
    public class SavePathProperty : ISavePathProperty, INotifyPropertyChanged
    {
        private string _objectType;
        private string _internalName;
        private string _value;

        /// <summary>
        /// Order and Name fix the XML element order as ObjectType, InternalName, Value, and keep
        /// the element names fixed even if a property is renamed.
        /// </summary>
        [DataMember(Order = 0, Name = "ObjectType")]
        public string ObjectType
        {
            get { return _objectType; }
            set
            {
                _objectType = value;
                NotifyPropertyChanged("ObjectType");
            }
        }

        [DataMember(Order = 1, Name = "InternalName")]
        public string InternalName
        {
            get { return _internalName; }
            set
            {
                _internalName = value;
                NotifyPropertyChanged("InternalName");
            }
        }

        [DataMember(Order = 2, Name = "Value")]
        public string Value
        {
            get { return _value; }
            set
            {
                _value = value;
                NotifyPropertyChanged("Value");
            }
        }

        #region INotifyPropertyChanged
        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        public void NotifyPropertyChanged(String propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }
        #endregion

        /// <summary>
        /// For example, ObjectType 'List', InternalName 'Title' and Value 'X' give
        /// SavePathProperty: (ObjectType: 'List', InternalName: 'Title', Value: 'X'). A null value
        /// shows as empty quotes.
        /// </summary>
        public override string ToString()
        {
            return "SavePathProperty: (ObjectType: '" + this.ObjectType +
                "', InternalName: '" + this.InternalName +
                "', Value: '" + this.Value + "')";
        }
    }
}
