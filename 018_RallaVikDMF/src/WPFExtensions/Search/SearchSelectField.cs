using System.Runtime.Serialization;

namespace RallaVik.DMF.WPFExtensions.Search
{
    /// <summary>
    /// A managed property a search mask asks for: its name, the column title, its type (e.g.
    /// DateTime, TaxonomyPicker, empty for text) and whether the column stays hidden.
    /// </summary>
    [DataContract]
    public class SearchSelectField
    {
        // SerializableDictionary's XmlSerializer creates the field before reading it.
        public SearchSelectField()
        {
        }

        public SearchSelectField(string name, string displayName, string type, bool hidden)
        {
            Name = name;
            DisplayName = displayName;
            Type = type;
            Hidden = hidden;
        }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string DisplayName { get; set; }

        [DataMember]
        public string Type { get; set; }

        [DataMember]
        public bool Hidden { get; set; }
    }
}
