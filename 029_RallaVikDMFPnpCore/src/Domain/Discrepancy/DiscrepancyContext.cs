/*
 * Compares a package's Xml site column and list definitions against the fields already in the
 * target site collection and writes each mismatch into a DiscrepancyReport.
 * ExecuteDiscrepancyCheck reads the lookups of an ExistingData, which must have had
 * LoadSiteColumns called first; with empty lookups no column matches, so the first check reports
 * nothing and every list field reference outside SiteColumns is reported as missing. The report is
 * wrapped in a DiscrepancyResult whose type depends only on whether any text was written.
 */
using System.Collections.Generic;
using System.Linq;
using RallaVik.DMF.PnpCore.Domain.Csom;
using RallaVik.DMF.PnpCore.Domain.PnP;

namespace RallaVik.DMF.PnpCore.Domain.Discrepancy
{
    public class DiscrepancyContext
    {
        private readonly Catalogue.PackageOption _packageOption;
        public List<SiteColumn> SiteColumns;
        public SiteList SiteList;

        public DiscrepancyContext(Catalogue.PackageOption packageOption, List<SiteColumn> siteColumns, SiteList siteList)
        {
            _packageOption = packageOption;
            SiteColumns = siteColumns;
            SiteList = siteList;
        }

        public DiscrepancyResult ExecuteDiscrepancyCheck(ExistingData existingData)
        {
            var discrepancyReport = new DiscrepancyReport(_packageOption);

            //check all site columns referenced by the library
            foreach (var siteColumn in SiteColumns)
            {
                // An Xml column is looked up both by id with braces stripped and by name hash, so
                // one existing field that matches both ways appears twice in this list.
                var matchingSiteColumns = new List<CsomField>();
                if (existingData.SiteColumnsHashedById.ContainsKey(siteColumn.GetIdMinusBraces()))
                    matchingSiteColumns.Add(existingData.SiteColumnsHashedById[siteColumn.GetIdMinusBraces()]);
                if (existingData.SiteColumnsHashedByName.ContainsKey(siteColumn.Name_HashCode))
                    matchingSiteColumns.AddRange(existingData.SiteColumnsHashedByName[siteColumn.Name_HashCode]);

                // A column with no existing counterpart is simply new and is not reported; only a
                // match that disagrees is.
                if (matchingSiteColumns.Any() && DiscrepancyDetected(siteColumn, matchingSiteColumns))
                {
                    discrepancyReport.AppendLine("The existing site column does not match the Xml definition of the site column");
                    foreach (var matchingSiteColumn in matchingSiteColumns)
                        discrepancyReport.AppendLine($"Existing Site Column : ID='{matchingSiteColumn.IdStringValue}'; Internal Name='{matchingSiteColumn.InternalName}'");
                    discrepancyReport.AppendLine($"Xml Definition of Site Column : ID='{siteColumn.ID}'; Name='{siteColumn.Name}'");
                    discrepancyReport.AppendDividerLine();
                }
            }

            //check the site columns referenced by the LIST Xml definition
            if (SiteList != null)
            {
                // ToDictionary throws ArgumentException if two Xml site columns share an ID or a
                // Name_HashCode.
                var siteColumnsHashedById = SiteColumns.ToDictionary(siteColumn => siteColumn.ID, sc => sc);
                var siteColumnsHashedByName = SiteColumns.ToDictionary(siteColumn => siteColumn.Name_HashCode, sc => sc);

                foreach (var siteListFieldRef in SiteList.FieldRefs)
                {
                    // Field refs defined among this package's own site columns are skipped; these
                    // keys are the raw IDs with braces, unlike the existing-data lookups.
                    if (!siteColumnsHashedById.ContainsKey(siteListFieldRef.ID) && !siteColumnsHashedByName.ContainsKey(siteListFieldRef.NameHashCode))
                    {
                        var matchingSiteColumns = new List<CsomField>();
                        var fieldRefIdMinusBraces = siteListFieldRef.ID.Replace("{", string.Empty).Replace("}", string.Empty);
                        if (existingData.SiteColumnsHashedById.ContainsKey(fieldRefIdMinusBraces))
                            matchingSiteColumns.Add(existingData.SiteColumnsHashedById[fieldRefIdMinusBraces]);
                        if (existingData.SiteColumnsHashedByName.ContainsKey(siteListFieldRef.NameHashCode))
                            matchingSiteColumns.AddRange(existingData.SiteColumnsHashedByName[siteListFieldRef.NameHashCode]);

                        // Unlike the first loop, any existing field with that id or name is enough
                        // here: only a reference that matches nothing at all is reported.
                        if (matchingSiteColumns.Count == 0)
                        {
                            discrepancyReport.AppendLine("The site column referenced by the libray's Xml definition does not exist in the site collection");
                            discrepancyReport.Append($"Xml Definition of Site Column : ID='{siteListFieldRef.ID}'; Name='{siteListFieldRef.Name}'");
                            if (siteListFieldRef.HasDisplayName())
                                discrepancyReport.AppendLine($"; DisplayName='{siteListFieldRef.DisplayName}'");
                            else
                                discrepancyReport.AppendLine();
                            discrepancyReport.AppendDividerLine();
                        }
                    }
                }
            }

            return new DiscrepancyResult(_packageOption, discrepancyReport);
        }

        private bool DiscrepancyDetected(SiteColumn siteColumn, List<CsomField> matchingSiteColumns)
        {
            foreach (var matchingSiteColumn in matchingSiteColumns)
            {
                // Every candidate must agree with the Xml column on both id and internal name,
                // ignoring case; an existing field with the same id but internal name Title2
                // against Xml name Title returns true.
                if (!matchingSiteColumn.IdStringValue.Equals(siteColumn.GetIdMinusBraces(), System.StringComparison.OrdinalIgnoreCase)
                || !matchingSiteColumn.InternalName.Equals(siteColumn.Name, System.StringComparison.OrdinalIgnoreCase))
                {
                    return true;
                }
            }
            return false;
        }
    }
}
