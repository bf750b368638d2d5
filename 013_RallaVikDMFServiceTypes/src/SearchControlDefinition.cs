using System;
using System.Runtime.Serialization;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace RallaVik.DMF.ServiceTypes
{
    [DataContract]
    public class SearchControlDefinition<T> : ISearchControlDefinition, INotifyPropertyChanged
    {
        #region Event Handling

        /// <summary>
        /// Event that is raised when a property value changes.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Called when [property changed].
        /// </summary>
        /// <param name="e">The <see cref="PropertyChangedEventArgs"/> instance containing the event data.</param>
        public void OnPropertyChanged(PropertyChangedEventArgs e)
        {
            PropertyChanged?.Invoke(this, e);
        }
        #endregion

        /// <summary>
        /// Called when [property changed].
        /// </summary>
        /// <param name="propertyName">Name of the property.</param>
        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            // Without a member name no event is raised.
            if (string.IsNullOrEmpty(propertyName)) return;
            OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }

        [IgnoreDataMember]
        protected bool IsDeserialized;

        private T _value;

        [DataMember]
        public virtual T Value
        {
            get
            {
                return _value;
            }
            set
            {
                _value = value;
                // Raised on every assignment, even when the value is unchanged, and also while the
                // serializer fills the property.
                OnPropertyChanged(new PropertyChangedEventArgs("Value"));
            }
        }

        /// <summary>
        /// Determines whether this instance has value. 
        /// </summary>
        public virtual bool HasValue()
        {
            if (Value != null)
            {
                // A value whose text form is empty counts as no value. An empty string returns
                // false.
                return (!String.IsNullOrEmpty(Value.ToString()));
            }
            return false;
        }

        #region ISearchControlDefinition Members

        [DataMember]
        public string Name { get; set; }
        [DataMember]
        public string Type { get; set; }
        [DataMember]
        public string DisplayName { get; set; }

        [DataMember]
        public string SearchPredicate { get; set; }

        [DataMember]
        public string MatchType { get; set; }

        /// <summary>
        /// Returns a string representation of the control value
        /// </summary>
        public virtual string ValueToString()
        {
            return string.Empty;
        }

        /// <summary>
        /// Sets the default value
        /// </summary>
        public virtual void SetDefaultValue(string value)
        {

        }

        /// <summary>
        /// Resets the Value property to the default (type specific) value
        /// </summary>

        public virtual void Reset()
        {

        }

        /// <summary>
        /// Return a string keyword expression representation
        /// </summary>
        public virtual string ToKeyword()
        {
            return string.Empty;
        }

        /// <summary>
        /// Return a string SQL expression
        /// </summary>
        public virtual string ToSQL()
        {
            // The base contributes no SQL. Derived controls override this.
            return string.Empty;
        }

        #endregion

        #region Serialization Event Handlers
        [OnDeserializing]
        private void OnDeserializing(StreamingContext context)
        {
            // The serializer does not run constructors, so the flag is cleared here before any
            // member is read. Derived setters can then tell that deserialization is still in
            // progress.
            IsDeserialized = false;
        }

        [OnDeserialized]
        private void OnDeserializedWrapper(StreamingContext context)
        {
            // Set only after every data member is filled, so it is true only for instances that
            // came from deserialization.
            IsDeserialized = true;
        }
        #endregion
    }
}
