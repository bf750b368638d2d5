/*
 * Gathers the context that a package menu action runs against. The constructor reads, according to
 * the menu's scope, the base web templates of the site collection and the site. For add actions at
 * list scope it also reads the current list. It does this through remote CSOM and HTTP calls and
 * stores each value under the same key in both the form and the template parameter sets. Callers
 * then attach further targets, such as a site list, site, site collection, team, channel, document
 * set or configuration zip, through the Add overloads and read them back through the matching
 * Contains and Get pairs.
 */
using RallaVik.DMF.PnpCore.Domain.PnP;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Helpers;
using System;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Csom;
using RallaVik.DMF.PnpCore.Domain.MV;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.Solutions.Provisioning.Shared.Domain.SP;
using RallaVik.Solutions.Provisioning.Shared.Domain.TM;

namespace RallaVik.DMF.PnpCore.Domain.Catalogue
{
    public partial class PackageParameters
    {
        #region Fields

        private readonly CsomHelper _csomHelper;

        private readonly HttpClientHelper _httpClientHelper;

        private readonly bool _includeList;

        private readonly bool _includeListChecked;

        private readonly bool _includeRepair;

        private readonly bool _includeRepairChecked;

        private readonly UIMenu _menuItem;

        private GenericSiteList _siteList;

        /// <summary>
        /// List read from SharePoint, either in the constructor for list-scope add actions or
        /// through Add(CsomList); it feeds the LIST_ context parameters.
        /// </summary>
        private CsomList _csomSiteList;

        private GenericSite _site;

        private GenericSiteCollection _siteCollection;

        private TmTeam _team;

        private TmChannel _channel;


        private ConfigurationZipFile _configurationZipFile;

        private readonly SpItem _spItem;

        #endregion Fields

        #region Constructor

        /// <summary>
        /// Context parameters are built before the include flags are stored, so
        /// SetContextParameters must not rely on those flags. menuItem is dereferenced at once, so
        /// a null one throws, and the remote calls run inside the constructor.
        /// </summary>
        public PackageParameters(CsomHelper csomHelper, HttpClientHelper httpClientHelper, UIMenu menuItem, SpItem spItem, bool includeList = false, bool includeListChecked = false, bool includeRepair = false, bool includeRepairChecked = false)
        {
            _csomHelper = csomHelper;
            _httpClientHelper = httpClientHelper;
            _menuItem = menuItem;
            _spItem = spItem;
            ContextFormParameters = new UIFormParameters();
            ContextTemplateParameters = new TemplateParameters();

            SetContextParameters();

            _includeList = includeList;
            _includeListChecked = includeListChecked;

            _includeRepair = includeRepair;
            _includeRepairChecked = includeRepairChecked;
        }

        #endregion Constructor

        #region Public property

        public UIFormParameters ContextFormParameters { get; private set; }

        public TemplateParameters ContextTemplateParameters { get; private set; }

        public bool ExcludeList
        {
            // True only when the list option is offered but not ticked: include true with checked
            // false gives true, and any other pair gives false.
            get { return _includeList && !_includeListChecked; }
        }

        public bool IsRepair
        {
            // Repair needs the option to be both offered and ticked.
            get { return _includeRepair && _includeRepairChecked; }
        }

        #endregion Public property

        #region Public methods

        public void Add(ConfigurationZipFile configurationZipFile) 
        {
            _configurationZipFile = configurationZipFile;
        }

        public void Add(GenericSiteList siteList)
        {
            _siteList = siteList;
        }

        public void Add(CsomList csomList) 
        {
            // Only one CSOM list may be set; for a list-scope add menu the constructor has already
            // loaded one, so calling this afterwards throws.
            if (_csomSiteList != null)
            {
                throw new System.ApplicationException("Unable to add a second csomList to the PackageParameters");
            }

            _csomSiteList = csomList;

            // Mirrors the list's properties into both context parameter sets, as the constructor
            // does.
            SetSiteListContextParameters();
        }

        public void Add(GenericSite site) 
        {
            _site = site;
        }

        public void Add(GenericSiteCollection siteCollection) 
        {
            _siteCollection = siteCollection;
        }

        public void Add(TmTeam team)
        {
            _team = team;
        }

        public void Add(TmChannel channel)
        {
            _channel = channel;
        }

        public void Add(SpDocumentSet documentSet) 
        {
            _documentSet = documentSet;
        }

        public UIMenu GetMenuItem()
        {
            return _menuItem;
        }

        public bool ContainsConfigurationZipFile()
        {
            return _configurationZipFile != null;
        }

        public ConfigurationZipFile GetConfigurationZipFile()
        {
            return _configurationZipFile;
        }

        public bool ContainsTeam()
        {
            return _team != null;
        }

        public TmTeam GetTeam()
        {
            return _team;
        }

        public bool ContainsChannel()
        {
            return _channel != null;
        }

        public TmChannel GetChannel()
        {
            return _channel;
        }

        public bool ContainsDocumentSet()
        {
            return _documentSet != null;
        }

        public SpDocumentSet GetDocumentSet()
        {
            return _documentSet;
        }

        public bool ContainsCsomSiteList() 
        {
            return _csomSiteList != null;
        }

        public bool ContainsSiteList() 
        {
            return _siteList != null;
        }

        public bool ContextContainsSiteList()
        {
          // All four keys must be present, the same ones written by SetSiteListContextParameters;
          // if any one is missing the result is false.
          return ContextFormParameters.Contains("LIST_DESCRIPTION") &&
            ContextFormParameters.Contains("LIST_TEMPLATE_TYPE") &&
            ContextFormParameters.Contains("LIST_TITLE") &&
            ContextFormParameters.Contains("LIST_URL_SEGMENT_NAME");
        }

        public CsomList GetCsomSiteList() 
        {
            return _csomSiteList;
        }

        public GenericSiteList GetSiteList() 
        {
            return _siteList;
        }

        /// <summary>
        /// Built from the added generic list rather than from the context; throws
        /// NullReferenceException if no list was added.
        /// </summary>
        public TemplateParameters GetSiteListTemplateParameters()
        {
            TemplateParameters templateParameters = new TemplateParameters();
            templateParameters.Add("LIST_DESCRIPTION", _siteList.Description);
            templateParameters.Add("LIST_TEMPLATE_TYPE", _siteList.TemplateType);
            templateParameters.Add("LIST_TITLE", _siteList.Title);
            templateParameters.Add("LIST_URL_SEGMENT_NAME", _siteList.UrlSegment);

            return templateParameters;
        }

        /// <summary>
        /// Reads from the form parameters the same four keys that the CSOM list populated.
        /// </summary>
        public GenericSiteList GetSiteListFromContext() 
        {
            return new GenericSiteList(ContextFormParameters.Get("LIST_DESCRIPTION"),
                                       ContextFormParameters.Get("LIST_TEMPLATE_TYPE"),
                                       ContextFormParameters.Get("LIST_TITLE"),
                                       ContextFormParameters.Get("LIST_URL_SEGMENT_NAME"));
        }

        public bool ContainsSite()
        {
            return _site != null;
        }

        public GenericSite GetSite()
        {
            return _site;
        }

        /// <summary>
        /// An explicitly added site collection wins; otherwise the value falls back to the template
        /// parameters gathered at construction.
        /// </summary>
        public string GetRootSiteBaseSiteTemplate()
        {
            if (_siteCollection != null)
            {
                return _siteCollection.TemplateNameAndConfigurationID;
            }

            return ContextTemplateParameters.Get_SiteCollection_BaseSiteTemplate();
        }

        public bool ContainsSiteCollection()
        {
            return _siteCollection != null;
        }

        public GenericSiteCollection GetSiteCollection()
        {
            return _siteCollection;
        }

        #endregion Public methods

        #region Private methods

        private void SetContextParameters()
        {
          // SiteList and Site scopes also load the site collection template, since both sit inside
          // one; any other scope adds no context parameters.
          switch (_menuItem.SpScope)
          {
                case SpScope.SiteList:
                SetContextSiteCollectionParameters();
                SetContextSiteParameters();
                // The current list is loaded only for add actions at list scope; other option
                // types leave _csomSiteList unset.
                if (_menuItem.OptionType == UIOptionType.Add)
                {
                    SetContextSiteListParameters();
                }
                break;
                case SpScope.SiteCollection:
                SetContextSiteCollectionParameters();
                break;
                case SpScope.Site:
                SetContextSiteCollectionParameters();
                SetContextSiteParameters();
                break;
          }
        }

        private void SetContextSiteListParameters()
        {
            // Fetches the list at the item URL within the item's site, then copies its fields into
            // the context.
            _csomSiteList = _csomHelper.GetListByUrl(_spItem.ItemUrl, _spItem.GetSiteUrl(), true);

            SetSiteListContextParameters();
        }

        private void SetSiteListContextParameters()
        {
            AddContextParameter("LIST_DESCRIPTION", _csomSiteList.Description);
            // BaseTemplate is stored in its string form, since context values are strings.
            AddContextParameter("LIST_TEMPLATE_TYPE", _csomSiteList.BaseTemplate.ToString());
            AddContextParameter("LIST_TITLE", _csomSiteList.Title);
            AddContextParameter("LIST_URL_SEGMENT_NAME", _csomSiteList.UrlSegment);
        }

        private void SetContextSiteCollectionParameters()
        {
            // The root web URL is resolved over HTTP from the parent site URL before that web is
            // read through CSOM.
            string rootWebUrl = SharePointHelper.GetRootWebUrl(_httpClientHelper, _spItem.ParentSiteUrl);

            CsomWeb csomWeb = _csomHelper.GetWeb(rootWebUrl);

            AddContextParameter("SITECOLLECTION_BASESITETEMPLATE", csomWeb.WebTemplateNameAndConfigurationId);
        }

        private void SetContextSiteParameters()
        {
            // Unlike the site collection step, this reads the web at the item's own site URL.
            CsomWeb csomWeb = _csomHelper.GetWeb(_spItem.GetSiteUrl());

            AddContextParameter("SITE_BASESITETEMPLATE", csomWeb.WebTemplateNameAndConfigurationId);
        }

        /// <summary>
        /// Each context value is written to both sets, so the form and template parameters stay in
        /// step.
        /// </summary>
        private void AddContextParameter(string parameterName, string value)
        {
            ContextFormParameters.Add(parameterName, value);
            ContextTemplateParameters.Add(parameterName, value);
        }

        #endregion Private methods
    }
}
