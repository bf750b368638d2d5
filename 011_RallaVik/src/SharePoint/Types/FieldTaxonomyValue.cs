/*
 * Represents a managed-metadata term value and converts it to and from the delimited strings used
 * to store such values. CreateFromFieldValues splits a multi-term string with a regular expression
 * and passes each piece to CreateFromFieldValue. CreateFromFieldValue reads an optional leading
 * lookup id before ";#" and a trailing term GUID after the last '|'. Value and TermValue write
 * those parts back out, and ToFormattedStringValue joins several TermValue strings with ';'.
 * Equality and hashing use only the term id text and the display name.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Profiling;

namespace RallaVik.SharePoint.Types
{
    [Serializable]
    public sealed class FieldTaxonomyValue : IFieldChoiceValue
    {
        /// <summary>
        /// Creates a <see cref="FieldTaxonomyValue"/> with a DisplayName but no taxonomy data
        /// </summary>
        private FieldTaxonomyValue(string label)
        {
            DisplayName = label;
            TermId = Guid.Empty;
        }

        /// <summary>
        /// Creates a <see cref="FieldTaxonomyValue"/> with an Id and a label (name)
        /// </summary>
        public FieldTaxonomyValue(Guid id, string label)
        {
            DisplayName = label;
            TermId = id;
        }

        /// <summary>
        /// Creates a <see cref="FieldTaxonomyValue"/> with an Id, a label (name), and a path
        /// </summary>
        public FieldTaxonomyValue(Guid id, string label, string path)
        {
            DisplayName = label;
            TermId = id;
            Path = path;
        }

        public string DisplayName { get; }

        public Guid TermId { get; set; }

        /// <summary>
        /// Guid.ToString() gives the hyphenated 32-digit form, which Equals and GetHashCode compare
        /// as text.
        /// </summary>
        public string Id => TermId.ToString();

        private int _lookupId;
        public int LookupId
        {
            get
            {
                // Zero, the default, and any negative value read as -1, so a value whose lookup id
                // was never set formats as "-1;#...".
                return _lookupId <= 0 ? -1 : _lookupId;
            }
            set
            {
                _lookupId = value;
            }
        }

        public bool IsValid => !string.IsNullOrEmpty(DisplayName);

        public bool HasId => TermId != Guid.Empty;

        public string Value
        {
            get
            {
                //for values that have neither value|guid just return the Display... should be unusual and not really expected
                if (!HasId)
                {
                    return DisplayName;
                }
                //otherwise, return the value formatted as lookupId;#value|guid
                return $@"{LookupId.ToString(CultureInfo.InvariantCulture)};#{DisplayName}|{TermId.ToString()}";
            }
        }

        public string TermValue
        {
            get
            {
                if (!HasId)
                {
                    return DisplayName;
                }
                // Same as Value without the lookup id prefix, e.g. "Finance|g";
                // ToFormattedStringValue joins these.
                return $@"{DisplayName}|{TermId.ToString()}";
            }
        }

        /// <summary>
        /// The path of the term, when one was supplied.
        /// </summary>
        public string Path { get; }

        public bool Equals(IFieldChoiceValue other)
        {
            if (other == null)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // LookupId and Path are ignored, so two values for the same term and label taken from
            // different items compare equal.
            return Id.Equals(other.Id) && DisplayName == other.DisplayName;
        }

        public override bool Equals(Object obj)
        {
            // The cast yields null for any other IFieldChoiceValue implementation, so object
            // equality only holds between FieldTaxonomyValue instances.
            return Equals(obj as FieldTaxonomyValue);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // Combines the same two members that Equals compares, so equal values hash alike;
                // unchecked lets the multiplication wrap rather than throw on overflow.
                return (Id.GetHashCode() * 397) ^ (DisplayName != null ? DisplayName.GetHashCode() : 0);
            }

        }

        internal FieldTaxonomyValue Clone()
        {
            // LookupId is copied through its getter, so an unset id is stored as -1, which reads
            // the same as before.
            return new FieldTaxonomyValue(TermId, DisplayName, Path)
            {
                LookupId = LookupId
            };
        }

        public override string ToString()
        {
            return DisplayName;
        }

        public static string ToFormattedStringValue(IList<FieldTaxonomyValue> terms)
        {
            if (terms == null || !terms.Any())
            {
                return string.Empty;
            }

            // Null entries are skipped and no trailing ';' is added, e.g. two terms give
            // "Finance|g1;HR|g2"; CreateFromFieldValues reads this form back.
            return string.Join(";", terms.Where(t => t != null).Select(t => t.TermValue));
        }

        public static IList<FieldTaxonomyValue> CreateFromFieldValues(string value)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(value))
                {
                    return new List<FieldTaxonomyValue>();
                }
                var fieldTaxonomyValues = new List<FieldTaxonomyValue>();

                // No ';' at all, or one only at index 0, means a single term, and that text goes
                // through CreateFromFieldValue unsplit.
                if (value.IndexOf(";", StringComparison.OrdinalIgnoreCase) <= 0)
                {
                    // dealing here with a single item not the old style array of values
                    fieldTaxonomyValues.Add(CreateFromFieldValue(value));
                    return fieldTaxonomyValues;
                }

                // The pattern ends each term at a ';', so the last term needs a terminating one.
                value = value.EndsWith(";") ? value : value + ";";
                // Group 1 is an optional "id;#" prefix (digits, optionally negative, optionally
                // after ';' or '#'); group 3 is the shortest run of at least two characters, not
                // starting with '#', up to the next ';'. "5;#Finance|g1;7;#HR|g2;" yields two
                // matches with group 1 "5;#" and "7;#", and "Finance|g1;HR|g2;" yields two with
                // group 1 empty.
                var regex = new Regex(@"([;]?[#]?-?([0-9]+)[;][#])?;?([^#].+?);");
                var matches = regex.Matches(value);

                var length = matches.Count;
                if (length > 0)
                {
                    for (var index = 0; index < length; index++)
                    {
                        FieldTaxonomyValue item;
                        // Matches that cannot be converted are dropped rather than failing the
                        // whole list.
                        if (ConvertRegexMatchToFieldTaxonomyValue(matches[index], out item))
                        {
                            fieldTaxonomyValues.Add(item);
                        }
                    }

                    return fieldTaxonomyValues;
                }
                else
                {
                    // With no match the whole text, now ending in ';', becomes a single term;
                    // CreateFromFieldValue trims that ';' off the GUID part.
                    Logger.WriteWarning("Could not convert value \"" + value + "\"");
                    fieldTaxonomyValues.Add(CreateFromFieldValue(value));
                    return fieldTaxonomyValues;
                }
            }
            catch (Exception ex)
            {
                // Any exception yields an empty list, so callers never see a parse error from this
                // method.
                Logger.WriteWarning(ex.ToString());
                return new List<FieldTaxonomyValue>();
            }
        }

        private static bool ConvertRegexMatchToFieldTaxonomyValue(Match match, out FieldTaxonomyValue convertedItem)
        {
            convertedItem = null;
            try
            {
                if (!match.Success)
                {
                    return false;
                }
                if (match.Groups.Count < 4)
                {
                    return false;
                }

                var value = match.Groups[3].ToString();
                convertedItem = CreateFromFieldValue(value);
                // The id from group 1 replaces whatever CreateFromFieldValue found: "5;#" trims to
                // 5, while an absent prefix trims to "" and gives -1.
                convertedItem.LookupId = int.TryParse(match.Groups[1].ToString().Trim(';', '#'), NumberStyles.Integer, CultureInfo.InvariantCulture, out int lookupId) ? lookupId : -1;
                return true;

            }
            catch (Exception ex)
            {
                Logger.WriteWarning(ex.ToString());
                return false;
            }
        }

        public static FieldTaxonomyValue CreateFromFieldValue(string fieldValue)
        {
            // Null input leaves vals null and throws below; any other input splits into at least
            // one part.
            var vals = fieldValue?.Split(new[] { ";#" }, StringSplitOptions.None);
            if (vals == null)
            {
                throw new ArgumentNullException(nameof(fieldValue));
            }

            var value = vals;
            var lookupId = -1;
            var fv = fieldValue;

            // In the "id;#rest" form the first part is the lookup id (-1 if it is not an integer),
            // and the rest is rejoined so that a ";#" inside the label is kept.
            if (value.Length > 1)
            {
                lookupId = int.TryParse(value[0], NumberStyles.Integer, CultureInfo.InvariantCulture, out int id) ? id : -1;
                fv = string.Join(";#", value, 1, value.Length - 1);
            }

            var vals2 = fv.Split('|');
            // Without a '|' there is no term GUID, so the label-only constructor is used together
            // with the lookup id.
            if (vals2.Length <= 1)
            {
                return new FieldTaxonomyValue(fieldValue)
                {
                    LookupId = lookupId
                };
            }

            // Everything before the last '|' is the label, so "3;#A|B|g" gives lookup id 3, label
            // "A|B" and term g; a last part that is not a GUID leaves TermId empty.
            var l = string.Join("|", vals2, 0, vals2.Length - 1);
            return new FieldTaxonomyValue(
                                        Guid.TryParse(vals2.Last().TrimEnd(';'), out Guid termId)
                                            ? termId
                                            : Guid.Empty,
                                        l)
            {
                LookupId = lookupId
            };
        }
    }
}
