using System;
using System.Collections.Generic;
using System.Linq;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>
    /// Stores the information about the filter that is selected and its chosen value.
    /// </summary>
    [Serializable]
    public class ChoiceFilter : KeyFilterControlDefinition
    {
        /// <summary>
        /// The choices that are available in this filter.
        /// when serializable instead of Dictionary<string, string> to
        /// ensure the order of the items doesn't change between uses.
        /// </summary>
        public SerializableDictionary<string, string> Choices { get; set; }

        /// <summary>
        /// The currently selected choice for the filter.
        /// </summary>
        public string SelectedChoice { get; set; }

        /// <summary>
        /// The id of tsp:ListItemFieldDescription field from ListItemFieldDescriptions
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// The internal name of the field this is filtering on.
        /// </summary>
        public string InternalName { get; set; }

        /// <summary>
        /// Default serialisation constructor.
        /// </summary>
        public ChoiceFilter()
        {
        }

        /// <summary>
        /// Sets the App Id, Name, Display Name and Default Value.
        /// </summary>
        public ChoiceFilter(string id, string internalName, string displayName, string name, SerializableDictionary<string, string> choices, string defaultValue)
        {
            // DisplayName and Name are members of the base definition.
            DisplayName = displayName;

            Id = id;
            InternalName = internalName;
            Name = name;
            Choices = choices;
            // The default becomes the initial selection. A null or empty default means the filter
            // contributes nothing.
            SelectedChoice = defaultValue;
        }

        /// <inheritdoc />
        public override (miveRenField field, IList<string> values) GetKeyFilterFieldAndValues(IEnumerable<miveRenField> fields)
        {
            (miveRenField field, List<string> values) =
                !string.IsNullOrEmpty(SelectedChoice) ? (GetFieldByInternalOrDisplayName(fields: fields, filterFieldKey: InternalName), new List<string> { SelectedChoice }) : (null, new List<string>());

            // An empty selection skips the field lookup and returns a null field with an empty
            // list. Otherwise the result is one value, for example "Open" gives a field looked up
            // by InternalName and the list ["Open"].
            return (field, values);
        }
    }

    /// <summary>
    /// Stores the information about the filter that is selected and its chosen value.
    /// </summary>
    [Serializable]
    public class NumberFilter : KeyFilterControlDefinition
    {
        /// <summary>
        /// The value of the filter.
        /// </summary>
        public string SelectedNumber { get; set; }

        /// <summary>
        /// The id of tsp:ListItemFieldDescription field from ListItemFieldDescriptions
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// The internal name of the field this is filtering on.
        /// </summary>
        public string InternalName { get; set; }

        /// <summary>
        /// Default serialisation constructor.
        /// </summary>
        public NumberFilter()
        {
        }

        /// <summary>
        /// Sets the App Id, Internal name, Display Name and Default Value.
        /// </summary>
        public NumberFilter(string id, string internalName, string displayName, string name, string defaultValue)
        {
            DisplayName = displayName;

            Id = id;
            InternalName = internalName;
            Name = name;

            // Stored as text exactly as given. Nothing here parses or checks that it is numeric.
            SelectedNumber = defaultValue;
        }

        /// <inheritdoc />
        public override (miveRenField field, IList<string> values) GetKeyFilterFieldAndValues(IEnumerable<miveRenField> fields)
        {
            (miveRenField field, List<string> values) =
                !string.IsNullOrEmpty(SelectedNumber) ? (GetFieldByInternalOrDisplayName(fields: fields, InternalName), new List<string> { SelectedNumber }) : (null, new List<string>());

            // Same rule as the choice filter: no number gives a null field and no values, and a
            // number gives a single-item list with that text.
            return (field, values);
        }
    }

    /// <summary>
    /// Stores the information about the filter that is selected and its chosen value.
    /// </summary>
    [Serializable]
    public class DateTimeFilter : KeyFilterControlDefinition
    {
        /// <summary>
        /// The value of the filter.
        /// </summary>
        public string SelectedDateTime { get; set; }

        /// <summary>
        /// The id of tsp:ListItemFieldDescription field from MSP_AllContentTypeProperties
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// The internal name of the field this is filtering on.
        /// </summary>
        public string InternalName { get; set; }

        /// <summary>
        /// Default serialisation constructor.
        /// </summary>
        public DateTimeFilter()
        {
        }

        /// <summary>
        /// Sets the App Id, Internal name, Display Name and Default Value.
        /// </summary>
        public DateTimeFilter(string id, string internalName, string displayName, string name, string defaultValue)
        {
            DisplayName = displayName;

            Id = id;
            InternalName = internalName;
            Name = name;
            // The date stays a string in whatever format the caller supplied. No parsing or
            // normalisation happens here.
            SelectedDateTime = defaultValue;
        }

        /// <inheritdoc />
        public override (miveRenField field, IList<string> values) GetKeyFilterFieldAndValues(IEnumerable<miveRenField> fields)
        {
            (miveRenField field, List<string> values) =
                !string.IsNullOrEmpty(SelectedDateTime) ? (GetFieldByInternalOrDisplayName(fields: fields, InternalName), new List<string> { SelectedDateTime }) : (null, new List<string>());

            // An empty date gives a null field and an empty list. Otherwise the one date string is
            // paired with the field found by InternalName.
            return (field, values);
        }
    }
}
