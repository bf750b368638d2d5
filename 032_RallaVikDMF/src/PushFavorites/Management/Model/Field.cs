using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace RallaVik.DMF.PushFavorites.Management.Model
{
    /// <summary>
    /// A column of the Subscriptions list as the new-subscription form edits it: its definition and the value
    /// entered (text, choice, "TRUE"/"FALSE", people or terms).
    /// </summary>
    public class Field : INotifyPropertyChanged
    {
        /// <summary>The column types the form has a template for.</summary>
        private static readonly string[] s_supportedTypes = { "Text", "Note", "Choice", "Boolean", "URL", "User", "UserMulti", "TaxonomyFieldType", "TaxonomyFieldTypeMulti" };

        private object _value;

        public event PropertyChangedEventHandler PropertyChanged;

        public string Title { get; set; }

        public string InternalName { get; set; }

        public string Type { get; set; }

        public bool Required { get; set; }

        public bool Hidden { get; set; }

        public IList<string> Choices { get; set; } = new List<string>();

        public List ParentList { get; set; }

        public object Value
        {
            get => _value;
            set
            {
                _value = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Value)));
            }
        }

        public bool IsUserField() => Type == "User" || Type == "UserMulti";

        public bool IsTaxonomyField() => Type == "TaxonomyFieldType" || Type == "TaxonomyFieldTypeMulti";

        internal bool IsSupported => s_supportedTypes.Contains(Type, StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Shown on the form: a visible column of a supported type that the command does not fill itself.
        /// </summary>
        public static bool CanShowField(Field field)
        {
            return field != null && !field.Hidden && field.IsSupported;
        }
    }
}
