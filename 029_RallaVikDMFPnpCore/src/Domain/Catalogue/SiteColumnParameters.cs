/*
 * Checks that each taxonomy site column's term group and term sets exist, either in the site
 * collection's own term group or among the tenant's term groups, and records template parameters
 * for them. For each term set, a "TermSet_Open:group:set" parameter holds "true" or "false"
 * according to whether the set is open for term creation. Each column with a default value gets a
 * parameter holding the resolved term. Term groups are fetched lazily, at most once per
 * SetContextParameters call.
 */
using RallaVik.DMF.PnpCore.Domain.Csom;
using RallaVik.DMF.PnpCore.Domain.PnP;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Shared.Domain.Data;
using System.Collections.Generic;
using System;
using System.Reflection;

namespace RallaVik.DMF.PnpCore.Domain.Catalogue
{
    public class SiteColumnParameters
    {
        #region Fields

        private readonly CsomHelper _csomHelper;

        private readonly string _webApplication_Url;

        private readonly string _rootSiteUrl;

        #endregion Fields

        #region Constructor

        public SiteColumnParameters(CsomHelper csomHelper, string webApplication_Url, string rootSite_Url)
        {
            _csomHelper = csomHelper;

            _webApplication_Url = webApplication_Url;
            _rootSiteUrl = rootSite_Url;

            ContextTemplateParameters = new TemplateParameters();
        }

        #endregion Constructor

        #region Public property

        public TemplateParameters ContextTemplateParameters { get; private set; }

        #endregion Public property

        #region Public methods

        /// <summary>
        /// Only taxonomy columns are processed; the others are skipped without any checks.
        /// </summary>
        public void SetContextParameters(List<SiteColumn> filteredSiteColumnDefinitions)
        {
            try
            {
                // Both stay null until a column needs them, so a list with no taxonomy columns
                // makes no term lookups.
                CsomTermGroup siteCollectionTermGroup = null;
                Dictionary<string, CsomTermGroup> tenantTermGroups = null;

                foreach (var siteColumn in filteredSiteColumnDefinitions)
                {
                    if (siteColumn.IsTaxonomy())
                    {
                        SiteColumnTermGroup siteColumnTermGroup = siteColumn.GetTermGroup();

                        if (siteColumnTermGroup.IsSiteCollectionTermGroup)
                        {
                            if (siteCollectionTermGroup == null)
                            {
                                // A false return from the lookup means the site collection has no
                                // term group, and the whole run stops.
                                if (!_csomHelper.GetSiteCollectionTermGroup(_rootSiteUrl, out siteCollectionTermGroup))
                                {
                                    throw new ProvisioningException("The term group for site collection with url of '" + _rootSiteUrl + "' does not exist.");
                                }
                            }

                            foreach (var siteColumnTermSet in siteColumnTermGroup.GetTermSets())
                            {
                                if (!siteCollectionTermGroup.ContainsTermSet(siteColumnTermSet))
                                {
                                    throw new ProvisioningException("The site collection with url of '" + _rootSiteUrl + "' is missing the term set with name of '" + siteColumnTermSet.Name + "'.");
                                }

                                CsomTermSet csomTermSet = siteCollectionTermGroup.GetTermSet(siteColumnTermSet);

                                // Site-collection sets are keyed under fixed group text rather
                                // than the group's real name; set "Regions" gives
                                // "TermSet_Open:sitecollectiontermgroupname:Regions".
                                string sitecollectionParamName = GetTermSetOpenParameterName("sitecollectiontermgroupname", csomTermSet.Name);

                                // Skipping keys already present lets several columns share one
                                // term set without a duplicate add.
                                if (!ContextTemplateParameters.Contains(sitecollectionParamName))
                                {
                                    ContextTemplateParameters.Add(sitecollectionParamName, GetTermSetOpenParameterValue(csomTermSet));
                                }
                            }
                        }
                        else
                        {
                            if (tenantTermGroups == null)
                            {
                                tenantTermGroups = new Dictionary<string, CsomTermGroup>();

                                foreach (var csomTermGroup in _csomHelper.GetTenantTermGroups(_webApplication_Url))
                                {
                                    // Groups are keyed by NameHashCode, so two tenant groups with
                                    // the same hash code make Add throw.
                                    tenantTermGroups.Add(csomTermGroup.NameHashCode, csomTermGroup);
                                }
                            }

                            if (!tenantTermGroups.ContainsKey(siteColumnTermGroup.NameHashCode))
                            {
                                throw new ProvisioningException("The tenant with url of '" + _webApplication_Url + "' is missing the term group with name of '" + siteColumnTermGroup.Name + "'.");
                            }

                            var tenantTermGroup = tenantTermGroups[siteColumnTermGroup.NameHashCode];

                            foreach (var siteColumnTermSet in siteColumnTermGroup.GetTermSets())
                            {
                                if (!tenantTermGroup.ContainsTermSet(siteColumnTermSet))
                                {
                                    throw new ProvisioningException("The tenant with url of '" + _webApplication_Url + "' is missing the term set with name of '" + siteColumnTermSet.Name + "'.");
                                }

                                CsomTermSet csomTermSet = tenantTermGroup.GetTermSet(siteColumnTermSet);

                                // Tenant sets use the real group name; group "Corporate" and set
                                // "Regions" give "TermSet_Open:Corporate:Regions".
                                string paramName = GetTermSetOpenParameterName(tenantTermGroup.Name, csomTermSet.Name);

                                if (!ContextTemplateParameters.Contains(paramName))
                                {
                                    ContextTemplateParameters.Add(paramName, GetTermSetOpenParameterValue(csomTermSet));
                                }
                            }
                        }

                        if (siteColumn.HasDefaultValue())
                        {
                            string defaultValueTermName = siteColumn.GetDefaultValueTermName();

                            // The term is looked up against the root site URL for site-collection
                            // groups and against the web application URL otherwise.
                            var term = _csomHelper.FindTerm((siteColumnTermGroup.IsSiteCollectionTermGroup ? _rootSiteUrl : _webApplication_Url), siteColumnTermGroup, defaultValueTermName);

                            // Keyed by the default value without hash tags, with a value made of
                            // order, name and id; order 1, term "North" and id g give
                            // "1;#North|g". Unlike the term set parameters, this add has no
                            // Contains check.
                            ContextTemplateParameters.Add(siteColumn.GetDefaultValueMinusHashTags(), string.Format("{0};#{1}|{2}", siteColumn.GetDefaultValueTermOrder(), term.Name, term.Id));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Every failure, including the ProvisioningExceptions above, is rewrapped with the
                // message "SetContextParameters failed. " plus the inner message, and the original
                // is kept as InnerException.
                throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + " failed. " + ex.Message, ex);
            }
        }

        #endregion Public methods

        #region Private methods

        private string GetTermSetOpenParameterName(string termGroupName, string termSetName)
        {
            return "TermSet_Open:" + termGroupName + ":" + termSetName;
        }

        private string GetTermSetOpenParameterValue(CsomTermSet termSet)
        {
            // Returns the lowercase strings "true" or "false", the form stored as the parameter
            // value.
            if (!termSet.IsOpenForTermCreation)
            {
                return "false";
            }
            return "true";
        }

        #endregion Private methods
    }
}
