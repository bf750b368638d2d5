/*
 * A filter groups keyed filter rules under one filter type and one property, and is serialized as
 * XML. MergeCustomData folds a custom filter into this one. Rules whose keys match are merged in
 * place by FilterRule.MergeCustomData, and custom rules with no match are added and marked New.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using RallaVik.DMF.PnpCore.Domain.Common;

namespace RallaVik.DMF.PnpCore.Domain.Rule
{
    [Serializable]
    [XmlType(TypeName = "Filter")]
    public class Filter : CommonMerge
    {

        [XmlAttribute(AttributeName = "FilterType")]
        public FilterType FilterType { get; set; }

        [XmlAttribute(AttributeName = "Property")]
        public string FilterProperty { get; set; }

        [XmlElement(ElementName = "FilterRule")]
        public List<FilterRule> FilterRules { get; set; } = new List<FilterRule>();

        #region merge custom data

        internal void MergeCustomData(Filter customFilter)
        {
            // Existing rules need distinct, non-blank keys: ToDictionary throws on a duplicate,
            // and a blank Key reads as null, which a dictionary rejects.
            var filterRuleHashByKey = FilterRules.ToDictionary(filterRule => filterRule.Key, fr => fr);
            foreach (var customFilterRule in customFilter.FilterRules)
            {
                if (filterRuleHashByKey.ContainsKey(customFilterRule.Key))
                {
                    filterRuleHashByKey[customFilterRule.Key].MergeCustomData(customFilterRule);
                    continue;
                }

                customFilterRule.DataType = Solutions.Provisioning.Shared.Domain.Data.DataType.New;
                filterRuleHashByKey.Add(customFilterRule.Key, customFilterRule);
            }

            FilterRules = filterRuleHashByKey.Values.ToList();
        }
        #endregion merge custom data
    }
}
