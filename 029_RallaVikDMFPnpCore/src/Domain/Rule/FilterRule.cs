/*
 * A filter rule is a keyed, sortable entry that can be switched on or off, with optional filter
 * and sub-filter values and a list of Where conditions, all serialized as XML.
 * MatchesSiteColumnFilteringRules checks the conditions against the site columns that exist.
 * MergeCustomData overlays a custom rule's values on this one and marks it Custom when anything
 * changed. Key, FilterValue and SubFilterValue keep the raw value but read back uppercased, and
 * blank values read as null, so comparisons and dictionary lookups see the uppercased form.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Csom;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Shared.Domain.Data;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Rule
{
    [Serializable]
    [XmlType(TypeName = "FilterRule")]
    public class FilterRule : CommonMerge
    {
        private string _key;

        [XmlAttribute(AttributeName = "Key")]
        public string Key
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(_key))
                    return _key.ToUpper();
                return null;
            }
            set
            {
                _key = value;
            }
        }

        private string _filterValue;

        [XmlAttribute(AttributeName = "Filter")]
        public string FilterValue
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(_filterValue))
                    return _filterValue.ToUpper();
                return null;
            }
            set
            {
                _filterValue = value;
            }
        }

        private string _subFilterValue;
        [XmlAttribute(AttributeName = "SubFilter")]
        public string SubFilterValue
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(_subFilterValue))
                    return _subFilterValue.ToUpper();
                return null;
            }
            set
            {
                _subFilterValue = value;
            }
        }

        [XmlAttribute(AttributeName = "SortOrder")]
        public int SortOrder { get; set; }

        [XmlAttribute(AttributeName = "Enabled")]
        public bool Enabled { get; set; }

        [XmlElement(ElementName = "Where")]
        public List<FilterCondition> FilterConditions { get; set; } = new List<FilterCondition>();

        #region print

        /// <summary>
        /// Joins the uppercased condition values with commas, e.g. 'TITLE,STATUS'; a blank value
        /// adds an empty entry.
        /// </summary>
        public string FilterConditions_ToString() 
            => string.Join(",", FilterConditions.Select(fc => fc.Value));

        /// <summary>
        /// Builds a one-line description such as
        /// (Key:'K1',Filter:'F1',SubFilter:'',SortOrder:2,Enabled:True,DataType:'...',Where:[TITLE]);
        /// a null value prints as empty.
        /// </summary>
        public string FilterRule_ToString()
        {
            var msg = new StringBuilder();
            msg.Append($"(Key:'{Key}',");
            msg.Append("Filter:'" + FilterValue + "',");
            msg.Append("SubFilter:'" + SubFilterValue + "',");
            msg.Append($"SortOrder:{SortOrder},");
            msg.Append($"Enabled:{Enabled},");
            msg.Append("DataType:'" + XmlDataHelper.DataTypeToString(DataType) + "',");
            msg.Append("Where:[" + FilterConditions_ToString() + "])");

            return msg.ToString();
        }
        #endregion print

        #region filter matching rule logic

        /// <summary>
        /// Returns true only when every condition holds. A condition without DoesNotExist needs its
        /// column present and, if it carries a formula, a calculated column of that name with the
        /// same formula. A DoesNotExist condition needs the column absent or, when it carries a
        /// formula, no calculated column of that name with that formula. No conditions at all gives
        /// true. Example: condition A (exists) and condition B (DoesNotExist) give true against
        /// columns {A} and false against {A, B}.
        /// </summary>
        internal bool MatchesSiteColumnFilteringRules(
            HashSet<string> existingSiteColumnHashByInternalName,
            List<CsomCalculatedField> existingCalculatedSiteColumns)
        {
            foreach (var filterCondition in FilterConditions.Where(fc => !fc.DoesNotExist))
            {
                // The lookup uses the uppercased Value, so the set must hold names in a form that
                // matches it, such as uppercase or a case-insensitive comparer.
                if (!existingSiteColumnHashByInternalName.Contains(filterCondition.Value))
                    return false;

                if (filterCondition.HasCalculatedFormula())
                {
                    // Calculated columns are matched by internal name ignoring case, and the
                    // formula text must then match ignoring case but otherwise exactly.
                    var matchingExistingSiteColumn = existingCalculatedSiteColumns.FirstOrDefault(
                        sc => sc.InternalName.Equals(filterCondition.Value, System.StringComparison.OrdinalIgnoreCase)
                        );
                    if (matchingExistingSiteColumn == null)
                        return false;

                    if (!matchingExistingSiteColumn.HasFormula)
                        return false;

                    if (!matchingExistingSiteColumn.Formula.Equals(filterCondition.CalculatedFormula, System.StringComparison.OrdinalIgnoreCase))
                        return false;
                }
            }

            foreach (var filterCondition in FilterConditions.Where(fc => fc.DoesNotExist))
            {
                if (filterCondition.HasCalculatedFormula())
                {
                    var matchingExistingSiteColumn = existingCalculatedSiteColumns.FirstOrDefault(
                        sc => sc.InternalName.Equals(filterCondition.Value, System.StringComparison.OrdinalIgnoreCase)
                        );
                    // Fails only when a calculated column of that name exists and has the same
                    // formula; a missing column, one without a formula or one with a different
                    // formula lets the condition pass.
                    if (matchingExistingSiteColumn != null)
                    {
                        if (matchingExistingSiteColumn.HasFormula)
                        {
                            if (matchingExistingSiteColumn.Formula.Equals(filterCondition.CalculatedFormula, System.StringComparison.OrdinalIgnoreCase))
                            {
                                return false;
                            }
                        }
                    }
                    // With a formula, the plain name check below is skipped, so a non-calculated
                    // column of that name does not fail the rule.
                    continue;
                }

                if (existingSiteColumnHashByInternalName.Contains(filterCondition.Value))
                    return false;
            }

            return true;
        }
        #endregion filter matching rule logic

        #region merge custom data

        /// <summary>
        /// Overlays the custom rule on this one. Filter and sub-filter values are taken only when
        /// the custom value is non-blank and differs. SortOrder and Enabled are taken whenever they
        /// differ, so the custom rule's values win, including 0 and false when its XML omits them.
        /// </summary>
        internal void MergeCustomData(FilterRule customFilterRule)
        {
            var isModified = false;

            // If this rule's FilterValue is blank, the getter returns null, which compares as
            // different; the same goes for SubFilterValue below.
            if (!string.IsNullOrWhiteSpace(customFilterRule.FilterValue) && !string.Equals(this.FilterValue, customFilterRule.FilterValue))
            {
                this.FilterValue = customFilterRule.FilterValue;
                isModified = true;
            }

            if (!string.IsNullOrWhiteSpace(customFilterRule.SubFilterValue) && !string.Equals(this.SubFilterValue, customFilterRule.SubFilterValue))
            {
                this.SubFilterValue = customFilterRule.SubFilterValue;
                isModified = true;
            }

            if (this.SortOrder != customFilterRule.SortOrder)
            {
                this.SortOrder = customFilterRule.SortOrder;
                isModified = true;
            }

            if (this.Enabled != customFilterRule.Enabled)
            {
                this.Enabled = customFilterRule.Enabled;
                isModified = true;
            }

            // A non-empty custom Where list replaces the existing conditions as a whole rather
            // than merging them, and an empty one leaves them untouched. The custom condition
            // instances are reused, not copied.
            if (customFilterRule.FilterConditions.Count > 0)
            {
                this.FilterConditions = new List<FilterCondition>();
                foreach (var filterCondtion in customFilterRule.FilterConditions)
                {
                    filterCondtion.DataType = DataType.New_IsCustom;  // special treatment for Where conditions!
                    this.FilterConditions.Add(filterCondtion);
                }
                isModified = true;
            }

            // DataType stays as it was when nothing changed.
            if (isModified)
                DataType = DataType.Custom;
        }
        #endregion merge custom data
    }
}
