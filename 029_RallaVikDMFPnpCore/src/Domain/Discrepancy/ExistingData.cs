/*
 * Loads the site collection's existing fields once and indexes them by id and by internal-name
 * hash, so discrepancy checks can look them up without further requests.
 */
using System.Collections.Generic;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Csom;
using RallaVik.DMF.PnpCore.Helpers;

namespace RallaVik.DMF.PnpCore.Domain.Discrepancy
{
    public class ExistingData
    {
        private readonly CsomHelper _csomHelper;
        private readonly HttpClientHelper _httpClientHelper;
        private bool _isLoaded = false;

        public List<CsomField> SiteColumns = new List<CsomField>();
        public Dictionary<string, CsomField> SiteColumnsHashedById { get; } = new Dictionary<string, CsomField>();
        public Dictionary<string, List<CsomField>> SiteColumnsHashedByName { get; } = new Dictionary<string, List<CsomField>>();

        public ExistingData(CsomHelper csomHelper, HttpClientHelper httpClientHelper)
        {
            _csomHelper = csomHelper;
            _httpClientHelper = httpClientHelper;
        }

        public void LoadSiteColumns(string url, BaseContext baseContext)
        {
            // Later calls return at once even with a different url, so the lookups keep the first
            // site's fields for the life of this object.
            if (!_isLoaded)
            {
                var rootWebUrl = SharePointHelper.GetRootWebUrl(_httpClientHelper, url);
                SiteColumns = _csomHelper.GetFields(rootWebUrl, baseContext);
                foreach (var siteColumn in SiteColumns)
                {
                    // Add throws ArgumentException on a repeated id, and the dictionary compares
                    // these keys case-sensitively.
                    SiteColumnsHashedById.Add(siteColumn.IdStringValue, siteColumn);
                    // Several fields can share one name hash, so each key holds a list.
                    if (SiteColumnsHashedByName.ContainsKey(siteColumn.InternalNameHashCode))
                        SiteColumnsHashedByName[siteColumn.InternalNameHashCode].Add(siteColumn);
                    else
                        SiteColumnsHashedByName.Add(siteColumn.InternalNameHashCode, new List<CsomField> { siteColumn });
                }
                _isLoaded = true;
            }
        }
    }
}
