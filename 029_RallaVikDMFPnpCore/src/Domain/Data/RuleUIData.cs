/*
 * Deserializes Filter elements under a RallaVik root and lets a custom file adjust them:
 * MergeCustomData matches each custom filter to the default filter with the same FilterType and
 * hands the merge to that filter.
 */
using RallaVik.DMF.PnpCore.Domain.Rule;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Data
{
    [Serializable()]
    [XmlRoot(ElementName = ("RallaVik"))]
    public class RuleUIData
    {
        [XmlElement(ElementName = ("Filter"))]
        public List<Filter> Filters { get; set; } = new List<Filter>();

        internal void MergeCustomData(RuleUIData customData)
        {
            Dictionary<FilterType, Filter> defaultFinderFilterSettings = Filters.ToDictionary(filter => filter.FilterType, f => f);
            foreach (Filter customFilter in customData.Filters)
            {
                // An unmatched type throws and reports the enum as its number; a repeated
                // FilterType among the defaults already throws in ToDictionary above.
                if (!defaultFinderFilterSettings.ContainsKey(customFilter.FilterType))
                {
                    throw new ApplicationException(string.Format("Custom '{0}' FilterType is invalid, ", (int)customFilter.FilterType) + "it must match a filter type");
                }
                defaultFinderFilterSettings[customFilter.FilterType].MergeCustomData(customFilter);
            }
        }
    }
}
