/*
 * Holds one search definition (query options, selected result fields, input controls, refiners and
 * location scope) that can be serialized as a data contract and built from an XML mask element.
 * The XML constructor fills every collection and maps each Field, Control and Refiner element to
 * its typed counterpart. GetFilter wraps the mask in a SearchFilter, and the internal search
 * methods pass that filter to the local service proxy through RunOnChannel, then turn the returned
 * XML string into an XDocument. Masks can be copied whole (SerializeClone, Clone), can take
 * control values from another mask (CopyValues) and can be compared (IsMatch). Changes to Location
 * and HubSiteId raise PropertyChanged for themselves and for the derived IsScopedSearch.
 */
#region Namespaces

using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Types;
using RallaVik.DMF.Utilities;
using RallaVik.SharePoint.Types;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;
using System.Xml.Linq;

#endregion Namespaces

namespace RallaVik.DMF.WPFExtensions.Search
{
    /// <summary>
    ///     Serializable SearchMask class.
    /// </summary>
    [DataContract]
    public class SearchMask : ICloneable, INotifyPropertyChanged
    {
        /// <summary>
        /// Raised by SetField only when a value actually changes, and by the Location and HubSiteId
        /// setters for IsScopedSearch.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        #region Properties

        /// <summary>
        ///     Value indicating whether the mask is lite.
        /// </summary>
        [DataMember]
        public bool isLite { get; set; }

        /// <summary>
        ///     Get the start row value of the filter.
        /// </summary>
        [DataMember]
        public int StartRow { get; set; }

        /// <summary>
        /// Backing store for SelectedFields, marked as the data member itself, so serialization
        /// reads and writes the field directly and skips the lazy getter.
        /// </summary>
        [DataMember]
        private SerializableDictionary<string, SearchSelectField> _SelectedFields;

        /// <summary>
        /// Backing store for Location; the setter keeps it non-null by turning null into an empty
        /// string.
        /// </summary>
        private string _location;

        private Guid _hubSiteId;

        /// <summary>
        ///     Gets or sets the the RefinerList
        /// </summary>
        [DataMember]
        public RefinerList RefinerList { get; set; }

        /// <summary>
        ///     Boolean value indicating if application level filter should be applied.
        /// </summary>
        [DataMember]
        public bool UseApplicationFilter { get; set; } = true;

        /// <summary>
        ///     Search mask name.
        /// </summary>
        [DataMember]
        public string Name { get; set; }

        /// <summary>
        ///     Search mask scope.
        /// </summary>
        [DataMember]
        public string scope { get; set; }

        /// <summary>
        ///     Value indicating if stemming is allowed.
        /// </summary>
        [DataMember]
        public bool EnableStemming { get; set; }

        /// <summary>
        ///     Value indicating if duplicate trimming is enabled.
        /// </summary>
        [DataMember]
        public bool TrimDuplicates { get; set; }

        /// <summary>
        ///     Value indicating if the dialog is outlook search dialog or not.
        /// </summary>
        [DataMember]
        public bool IsFromOutlookSearchDialog { get; set; }

        /// <summary>
        ///     Value indicating if the file type query should be ignored.
        /// </summary>
        [DataMember]
        public bool IgnoreFileTypeQuery { get; set; }

        /// <summary>
        ///     Value indicating the where query to be used.
        /// </summary>
        [DataMember]
        public string WhereQuery { get; set; }

        /// <summary>
        ///     Get or sets the SelectedFields that should be used.
        /// </summary>
        public SerializableDictionary<string, SearchSelectField> SelectedFields
        {
            // Builds the dictionary lazily on first read, so a mask that was deserialized with
            // only the legacy selectFields data still yields usable SelectedFields.
            get
            {
                if (this._SelectedFields == null)
                {
                    this._SelectedFields = new SerializableDictionary<string, SearchSelectField>();
                    // Each legacy entry becomes a visible field with no type, the dictionary key
                    // as its name and the stored string in the second argument, the slot the XML
                    // constructor fills with DisplayName.
                    if (this.selectFields != null)
                        foreach (var key in this.selectFields)
                            this._SelectedFields.Add(key.Key, new SearchSelectField(key.Key, key.Value, string.Empty, false));
                }

                return this._SelectedFields;
            }

            // Assigning a non-null dictionary here means the getter never falls back to
            // selectFields for this instance.
            set { this._SelectedFields = value; }
        }

        /// <summary>
        ///     Value indicating the fields that need to be used.
        ///     [Value should no longer be in use. Instead use SelectedFields]
        /// </summary>
        [DataMember]
        [Obsolete(
            "selectFields has been replaced by SelectedFields to add additional functionality. This property should no longer be used but is requried for backward compatibility.")]
        public SerializableDictionary<string, string> selectFields { get; set; }

        /// <summary>
        ///     List of custom controls that need to be used.
        /// </summary>
        [DataMember]
        public List<ISearchControlDefinition> Controls { get; set; }

        /// <summary>
        ///     Server information.
        /// </summary>
        [DataMember]
        public string ServerLocation { get; set; }

        /// <summary>
        ///     List of file types that need to be used.
        /// </summary>
        [DataMember]
        public List<string> FileTypes { get; set; }

        /// <summary>
        ///     Get or sets the location to search.
        /// </summary>
        [DataMember]
        public string Location
        {
            get { return this._location; }

            set
            {
                // Null is stored as an empty string, so IsScopedSearch and IsMatch always see a
                // string; SetField raises Location only on a real change, while IsScopedSearch is
                // raised on every assignment.
                this.SetField(ref this._location, value ?? string.Empty);
                this.OnPropertyChanged(nameof(this.IsScopedSearch));
            }
        }

        /// <summary>
        ///     Get or sets the hub site Id.
        /// </summary>
        [DataMember]
        public Guid HubSiteId
        {
            // HubSiteId is the second scope input: a non-empty Guid makes IsScopedSearch true even
            // when Location is blank.
            get { return this._hubSiteId; }
            set
            {
                // SetField supplies "HubSiteId" as the event name through CallerMemberName, and
                // the next line then reports IsScopedSearch explicitly because that property has
                // no setter of its own.
                this.SetField(ref this._hubSiteId, value);
                this.OnPropertyChanged(nameof(this.IsScopedSearch));
            }
        }

        /// <summary>
        ///     Get or sets the sorting default field or order.
        ///     Value is either write+ (oldest first) or write- (newest first).
        /// </summary>
        [DataMember]
        public string Sort { get; set; }

        /// <summary>
        ///     Gets or sets login name(this is the target name we need to connect to).
        /// </summary>
        [DataMember]
        public string LoginName { get; set; }

        /// <summary>
        ///     Get or sets the whether the search is actually scoped for location.
        /// </summary>
        [IgnoreDataMember]
        public bool IsScopedSearch => !string.IsNullOrWhiteSpace(this.Location) || this.HubSiteId != Guid.Empty;

        /// <summary>
        /// Defaults to an empty string rather than null, which matters for IsMatch: a mask that
        /// never sets it equals another unset mask but not one that holds null.
        /// </summary>
        [DataMember]
        public string DomainFriendlyName { get; set; } = string.Empty;

        #endregion Properties

        #region Methods

        /// <summary>
        ///     Constructor.
        /// </summary>
        public SearchMask()
        {
            // A new mask starts at the first row; the XML constructor chains here via this().
            this.StartRow = 0;
        }

        /// <summary>
        ///     Get the current filter based on the mask.
        /// </summary>
        /// <returns></returns>
        public SearchFilter GetFilter()
        {
            // The number of rows per page comes from the application settings rather than from the
            // mask, and the filter is tied to this mask's ServerLocation.
            return new SearchFilter(this, DMFUtilities.DMFSettings.Current.FileListReturnRows.Value,
                this.ServerLocation);
        }

        /// <summary>
        /// Reads a Mask element; Name is required because its Value is read without a null check,
        /// so a missing Name attribute throws a NullReferenceException. The islite flag is stored
        /// as is, and hidden is the default Hidden state for every Field element that lacks a
        /// parsable Hidden attribute of its own.
        /// </summary>
        public SearchMask(XElement maskData, string serverlocation, bool islite, bool hidden)
            : this()
        {
            // isLite later sends search down the SearchClientOnly branch instead of the SharePoint
            // query calls.
            this.isLite = islite;

            // Since v9.1, SiteCollectionUrl attribute has been obsoleted.
            // Read the value of ServerLocation from the Selector
            if (maskData.Attribute("SiteCollectionUrl") == null)
                this.ServerLocation = serverlocation;
            else
                this.ServerLocation = maskData.Attribute("SiteCollectionUrl").Value;

            // All collections are created up front so that the Add calls below and the
            // Controls.Last() lookups never meet null.
            this.Controls = new List<ISearchControlDefinition>();
            this.FileTypes = new List<string>();
            // Assigning through the setter makes the getter's legacy selectFields copy unreachable
            // for masks built from XML.
            this.SelectedFields = new SerializableDictionary<string, SearchSelectField>();
            this.RefinerList = new RefinerList();

            this.Name = maskData.Attribute("Name").Value;

            // ResultSource wins over Scope; when both are missing the scope falls back to
            // "mvAllSites".
            if (maskData.Attribute("Scope") == null && maskData.Attribute("ResultSource") == null)
                this.scope = "mvAllSites";
            else if (maskData.Attribute("ResultSource") != null)
                this.scope = maskData.Attribute("ResultSource").Value;
            else
                this.scope = maskData.Attribute("Scope").Value;

            // Defaults used when the attribute is absent: stemming and duplicate trimming on,
            // file-type query not ignored.
            var ignoreFileTypeQuery = "False";
            var stemming = "True";
            var trimDuplicates = "True";

            if (maskData.Attribute("EnableStemming") != null)
                stemming = maskData.Attribute("EnableStemming").Value;

            if (maskData.Attribute("TrimDuplicates") != null)
                trimDuplicates = maskData.Attribute("TrimDuplicates").Value;

            if (maskData.Attribute("Where") != null)
                this.WhereQuery = maskData.Attribute("Where").Value;

            if (maskData.Attribute("IgnoreFileTypeQuery") != null)
                ignoreFileTypeQuery = maskData.Attribute("IgnoreFileTypeQuery").Value;

            // SortOrder accepts both display text and the internal token, case-insensitively;
            // "Date (Newest)" lowercases to "date (newest)" and becomes "write-", an unknown value
            // becomes an empty string, and a missing attribute leaves Sort null.
            if (maskData.Attribute("SortOrder") != null)
            {
                if (maskData.Attribute("SortOrder").Value.ToLowerInvariant().Equals("date (oldest)") ||
                    maskData.Attribute("SortOrder").Value.ToLowerInvariant().Equals("write+"))
                    this.Sort = "write+";
                else if (maskData.Attribute("SortOrder").Value.ToLowerInvariant().Equals("date (newest)") ||
                         maskData.Attribute("SortOrder").Value.ToLowerInvariant().Equals("write-"))
                    this.Sort = "write-";
                else
                    this.Sort = string.Empty;
            }

            // Only text equal to "True" (ignoring case) counts as true; "1" or "yes" give false.
            this.EnableStemming = stemming.Equals(true.ToString(), StringComparison.CurrentCultureIgnoreCase);
            this.TrimDuplicates = trimDuplicates.Equals(true.ToString(), StringComparison.CurrentCultureIgnoreCase);
            this.IgnoreFileTypeQuery =
                ignoreFileTypeQuery.Equals(true.ToString(), StringComparison.CurrentCultureIgnoreCase);

            var ctrls = maskData.Element("Controls");
            // Deferred LINQ query: it is re-run against the XML each time the field loop looks up
            // a control and again in the control loop below.
            var mcontrols = maskData.Descendants("Control").Select(p => p);

            // Every Field element anywhere under the mask becomes a SelectedFields entry keyed by
            // its Name attribute.
            foreach (var fldElement in maskData.Descendants("Field").Select(p => p))
            {
                // An empty type means the field has no special handling; the branches below give
                // it one only when a rule applies.
                var fieldType = string.Empty;

                // An explicit Type attribute always wins over the name and control based rules.
                if (fldElement.Attribute("Type") != null)
                {
                    fieldType = fldElement.Attribute("Type").Value;
                }
                else
                {
                    // The write DateRange is a special case that is passed by the Rest Search but the use of the 
                    // DateRange control is not appropriate.
                    if (fldElement.Attribute("Name").Value == "mvReceivedTime" ||
                        fldElement.Attribute("Name").Value.ToLowerInvariant() == "write")
                    {
                        // Fields named "mvReceivedTime" (exact case) or "write" (any case) are
                        // treated as plain dates rather than matched to a DateRange control.
                        fieldType = "DateTime";
                    }
                    else
                    {
                        try
                        {
                            // Matches the control whose Name, cut at the first '|', equals the
                            // field name ignoring case; a control named "Category|x" matches the
                            // field "category". A matching taxonomypicker or taxonomysearch
                            // control marks the field as TaxonomyPicker.
                            var control = mcontrols.FirstOrDefault(a =>
                                string.Equals(a.Attribute("Name")?.Value.Split('|')[0],
                                    fldElement.Attribute("Name")?.Value, StringComparison.OrdinalIgnoreCase));
                            if (control != null)
                                if (string.Equals(control.Attribute("Type").Value, "taxonomypicker",
                                        StringComparison.OrdinalIgnoreCase)
                                    || string.Equals(control.Attribute("Type").Value, "taxonomysearch",
                                        StringComparison.OrdinalIgnoreCase))
                                    fieldType = "TaxonomyPicker";
                        }
                        catch (Exception ex)
                        {
                            // A failure here, for example a matched control without a Type
                            // attribute, only costs the field its special type; the field is still
                            // added below.
                            fieldType = string.Empty;
                            DMFUtilities.Trace.WriteWarning(
                                $"Exception occurred while trying to set search field type: {ex}");
                        }
                    }
                }

                // TryParse accepts "true"/"false" in any case; anything else leaves fieldHidden at
                // the constructor's hidden argument.
                var isHidden = false;
                var fieldHidden = hidden;
                if (fldElement.Attribute("Hidden") != null &&
                    bool.TryParse(fldElement.Attribute("Hidden").Value, out isHidden))
                    fieldHidden = isHidden;

                // Without a DisplayName the field name is shown as its own label.
                if (fldElement.Attribute("DisplayName") == null)
                    this.SelectedFields.Add(fldElement.Attribute("Name").Value,
                        new SearchSelectField(fldElement.Attribute("Name").Value, fldElement.Attribute("Name").Value,
                            fieldType, fieldHidden));
                else
                    this.SelectedFields.Add(fldElement.Attribute("Name").Value,
                        new SearchSelectField(fldElement.Attribute("Name").Value,
                            fldElement.Attribute("DisplayName").Value, fieldType, fieldHidden));
            }

            // Path is added as a hidden field labelled "Url" unless the mask already lists it.
            if (!this.SelectedFields.ContainsKey("Path"))
                this.SelectedFields.Add("Path", new SearchSelectField("Path", "Url", string.Empty, true));

            // UniqueId is added hidden only when the server entry reports Is365 as true; the
            // lookup uses the serverlocation argument even when SiteCollectionUrl supplied a
            // different ServerLocation.
            if (!this.SelectedFields.ContainsKey("UniqueId") &&
                Convert.ToBoolean(DMFUtilities.ServerCollection.Current[serverlocation].Is365))
                this.SelectedFields.Add("UniqueId", new SearchSelectField("UniqueId", "UniqueId", string.Empty, true));

            // Each branch of the switch appends exactly one control, including the default branch
            // through its catch, so Controls.Last() below always refers to the control just
            // created for el.
            foreach (var el in mcontrols)
            {
                // The Type attribute is required here; a Control element without it throws before
                // any control is added for it.
                switch (el.Attribute("Type").Value)
                {
                    case "Text":
                        var txCtrl = new TextSearchControlDef();
                        // When Value is present it becomes the initial value of the text box.
                        if (el.Attribute("Value") != null)
                            txCtrl.SetDefaultValue(el.Attribute("Value").Value);
                        this.Controls.Add(txCtrl);
                        break;

                    case "TextHeader":
                        this.Controls.Add(new TextHeaderSearchControlDef());
                        break;

                    case "Dropdown":
                        var selectedValue = string.Empty;
                        var choicesCtrl = new ChoiceSearchControlDef();

                        // Items are keyed by display name with the stored value as data; when
                        // several items are marked Selected, the last one wins, and with none the
                        // default is an empty string.
                        foreach (var chElement in el.Elements("Item"))
                        {
                            var value = chElement.Attribute("Value")?.Value ?? string.Empty;
                            var displayName = chElement.Attribute("DisplayName") == null
                                ? value
                                : chElement.Attribute("DisplayName").Value;
                            choicesCtrl.Items.Add(displayName, value);
                            if (chElement.Attribute("Selected") != null && chElement.Attribute("Selected").Value
                                    .Equals("True", StringComparison.OrdinalIgnoreCase))
                                selectedValue = value;
                        }

                        // We need to set the default value after the items
                        choicesCtrl.SetDefaultValue(selectedValue);
                        this.Controls.Add(choicesCtrl);
                        break;

                    case "Checkbox":

                        // A checkbox's Value serves both as its TextValue and as its initial
                        // value; without Value both stay unset.
                        var bCtrl = new BooleanSearchControlDef();
                        var val = el.Attribute("Value")?.Value;
                        if (val != null)
                        {
                            bCtrl.TextValue = val;
                            bCtrl.SetDefaultValue(val);
                        }

                        this.Controls.Add(bCtrl);
                        break;

                    case "Optional":
                        var oCtrl = new DefaultSearchControlDef();
                        if (el.Attribute("Value") != null)
                            oCtrl.SetDefaultValue(el.Attribute("Value").Value);
                        this.Controls.Add(oCtrl);
                        break;

                    case "DateRange":
                        var dCtrl = new DateSearchControlDef();
                        // The control is added before its options are set; the later changes go to
                        // the same object already in the list.
                        this.Controls.Add(dCtrl);

                        var showTimeAttribute = el.Attribute("ShowTime");

                        // ShowTime is turned on by "True" (any case) or "1"; a blank or missing
                        // attribute leaves the control's own default.
                        if (showTimeAttribute != null && !string.IsNullOrWhiteSpace(showTimeAttribute.Value))
                            dCtrl.ShowTime = showTimeAttribute.Value.Equals("True",
                                StringComparison.OrdinalIgnoreCase) || showTimeAttribute.Value.Equals("1",
                                StringComparison.OrdinalIgnoreCase);

                        // Both bounds go into one string joined by '#'; From "a" with no To gives
                        // "a#", and To "b" alone gives "#b".
                        if (el.Attribute("From") != null || el.Attribute("To") != null)
                            dCtrl.SetDefaultValue(el.Attribute("From")?.Value + "#" + el.Attribute("To")?.Value);
                        break;

                    case "BDC":
                        var bdcCtrl = new DefaultSearchControlDef();
                        if (el.Attribute("Value") != null)
                            bdcCtrl.SetDefaultValue(el.Attribute("Value").Value);
                        this.Controls.Add(bdcCtrl);
                        break;

                    case "MultiCheckBox":
                        // MultiCheckBox gets a plain default definition and takes no initial value
                        // from the element.
                        this.Controls.Add(new DefaultSearchControlDef());
                        break;

                    case "AdvancedBooleanSearch":
                        var abCtrl = new AdvancedBooleanSearchControlDef();
                        if (el.Attribute("Value") != null)
                            abCtrl.SetDefaultValue(el.Attribute("Value").Value);
                        this.Controls.Add(abCtrl);
                        break;

                    case "TaxonomySearch":
                        // Taxonomy Search
                        var tCtrl = new TaxonomySearchControlDef();
                        if (el.Attribute("Value") != null)
                            tCtrl.SetDefaultValue(el.Attribute("Value").Value);
                        this.Controls.Add(tCtrl);
                        break;

                    case "EnterpriseKeyword":
                        // EnterpriseKeyword Search
                        var ekCtrl = new EnterpriseKeywordSearchControlDef();
                        if (el.Attribute("Value") != null)
                            ekCtrl.SetDefaultValue(el.Attribute("Value").Value);
                        this.Controls.Add(ekCtrl);
                        break;

                    case "Hidden":
                        var hCtrl = new HiddenSearchControlDef();
                        if (el.Attribute("Value") != null)
                            hCtrl.SetDefaultValue(el.Attribute("Value").Value);
                        this.Controls.Add(hCtrl);
                        break;

                    // Unknown types are looked up among the custom search fields registered by
                    // external libraries, matched exactly on FieldType and skipping entries
                    // without a SearchDefinition.
                    default:
                        try
                        {
                            // Get the field types that are exposed by the external dlls
                            var externalFieldTypes = DMFUtilities.ExternalSearchFieldHelper.ExternalCustomSearchFields
                                .Where(p => p.FieldType == el.Attribute("Type").Value &&
                                            p.SearchDefinition != null);

                            // Copy or replace the SearchControl Definition based on the external fields
                            var serializedCopyControl = externalFieldTypes.Any()
                                ? (ISearchControlDefinition)DMFUtilities.Serializer.CopyObject(
                                    externalFieldTypes.FirstOrDefault().SearchDefinition)
                                : new DefaultSearchControlDef();

                            // The initial value is applied to the instance that goes into
                            // Controls, not to the registered SearchDefinition itself.
                            if (el.Attribute("Value") != null)
                                serializedCopyControl.SetDefaultValue(el.Attribute("Value").Value);

                            this.Controls.Add(serializedCopyControl);
                        }
                        catch (Exception)
                        {
                            // Any failure while resolving or setting up an external type still
                            // leaves one plain control in the list, which keeps the
                            // Controls.Last() assumption below true.
                            this.Controls.Add(new DefaultSearchControlDef());
                        }

                        break;
                }

                // These shared attributes are applied after the switch so every control type gets
                // them the same way.
                if (el.Attribute("DisplayName") != null)
                    this.Controls.Last().DisplayName = el.Attribute("DisplayName").Value;

                if (el.Attribute("MatchType") != null)
                    this.Controls.Last().MatchType = el.Attribute("MatchType").Value;

                if (el.Attribute("Name") != null)
                    this.Controls.Last().Name = el.Attribute("Name").Value;

                if (el.Attribute("SearchPredicate") != null)
                    this.Controls.Last().SearchPredicate = el.Attribute("SearchPredicate").Value;

                if (el.Attribute("Type") != null)
                    this.Controls.Last().Type = el.Attribute("Type").Value;
            }

            // initialize the RefinerList
            if (maskData.Descendants("Refiner").FirstOrDefault() != null)
            {
                // RefinerList is replaced only when the mask has at least one Refiner element;
                // otherwise the empty list from above stays. Refiner attributes are read in lower
                // case, "name" and "displaytext", and both are required.
                this.RefinerList = new RefinerList();

                foreach (var refinerEl in maskData.Descendants("Refiner").Select(p => p))
                    this.RefinerList.Refiners.Add(new Refiner(refinerEl.Attribute("name").Value,
                        refinerEl.Attribute("displaytext").Value));
            }
        }

        #endregion Methods

        #region Interfaces

        /// <summary>
        ///     Run the search quering on client-side
        /// </summary>
        /// <param name="currentFilter"></param>
        /// <param name="totalrows"></param>
        internal IDMFItemsCollection searchClientOnly(SearchFilter currentFilter, out int totalrows, out bool istotalrowsexact, out List<ClientOnlyRefiner> refinerData, int start = 0, int count = 100, string refiners = "", string refinertoken = "")
        {
            // Defaults returned when the call is aborted: an empty collection is replaced by null,
            // and the out values keep zero, false and an empty refiner list.
            var results = new DMFItemsCollection() as IDMFItemsCollection;
            istotalrowsexact = false;
            totalrows = 0;
            var totalNumberOfRows = 0;
            refinerData = new List<ClientOnlyRefiner>();
            var searchRefinerData = new List<ClientOnlyRefiner>();
            var rowsExact = false;

            try
            {
                // Store to temp variable because out is not supported for lamba
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                {
                    // The REST call gets the mask's Sort and Location, while the query itself
                    // comes from currentFilter; start and count page the results.
                    results = proxy.SearchUsingREST(currentFilter, this.ServerLocation, start, count, refiners,
                              refinertoken, this.Sort, this.Location, out totalNumberOfRows, out rowsExact, out searchRefinerData);
                });

                // The out parameters are set only after RunOnChannel returns, so an exception
                // leaves them at the defaults above.
                refinerData = searchRefinerData;
                totalrows = totalNumberOfRows;
                istotalrowsexact = rowsExact;
            }
            catch (System.Threading.ThreadAbortException)
            {
                // A thread abort is turned into a null result; the runtime still re-raises
                // ThreadAbortException at the end of the catch block unless the abort is reset.
                results = null;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                // Other failures are logged and then passed on unchanged to the caller.
                throw;
            }
            return results;
        }

        /// <summary>
        ///     Search & parse it to DMF results..
        /// </summary>
        /// <param name="currentFilter"></param>
        /// <param name="rootEl"></param>
        internal IDMFItemsCollection search(SearchFilter currentFilter, out XDocument rootEl, int start = 0, int count = 100, string refiners = "", string refinertoken = "")
        {
            // Starts empty so a service call that never assigns results still yields a collection
            // rather than null.
            IDMFItemsCollection results = new DMFItemsCollection();
            rootEl = null;
            try
            {
                var retval = string.Empty;
                // The query text is built from the filter's mask and its ServerLocation, while the
                // service calls below use this mask's ServerLocation, Sort and Location.
                var sql = QueryProcessing.ToSQL(currentFilter.Mask.ServerLocation, currentFilter.Mask);

                if (currentFilter.Mask.isLite)
                {
                    // Store to temp variable because out is not supported for lamba
                    LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                    {
                        // The lite path passes paging, refiners and sorting to one service call
                        // and returns its raw XML in retval.
                        results = proxy.SearchClientOnly(currentFilter, this.ServerLocation, sql, start, count, refiners, refinertoken, this.Sort, this.Location, out retval);
                    });

                    // The below might not be required as we parse the string inside the DP
                    if (!string.IsNullOrEmpty(retval))
                    {
                        rootEl = XDocument.Parse(retval);
                    }
                    else
                    {
                         // An empty reply is replaced by a Results document with zero rows so that
                         // callers can still read TotalRows and IsTotalRowsExact, and any returned
                         // items are dropped.
                         rootEl = XDocument.Parse("<Results TotalRows=\"0\" IsTotalRowsExact=\"False\"></Results>");
                         results = new DMFItemsCollection();
                    }
                }
                else
                {
                    // A count of zero asks for an unpaged search; with refiners, the refiner call
                    // still gets a fixed window of rows 0 to 100.
                    if (count == 0)
                    {
                        if (string.IsNullOrEmpty(refiners))
                            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                            {
                                results = proxy.SearchSharePoint2(currentFilter, this.ServerLocation, sql,
                                    this.TrimDuplicates, this.EnableStemming, out retval);
                            });
                        else
                            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                            {
                                results = proxy.SearchSharePointWithRefiners(currentFilter, this.ServerLocation, sql,
                                    this.TrimDuplicates, this.EnableStemming, 0, 100, refiners, refinertoken,
                                    out retval);
                            });
                    }
                    else
                    {
                        // A positive count selects the paged calls, which forward start and count
                        // unchanged.
                        if (string.IsNullOrEmpty(refiners))
                            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                            {
                                results = proxy.SearchSharePoint2paged(currentFilter, this.ServerLocation, sql,
                                    this.TrimDuplicates, this.EnableStemming, start, count, out retval);
                            });
                        else
                            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                            {
                                results = proxy.SearchSharePointWithRefiners(currentFilter, this.ServerLocation, sql,
                                    this.TrimDuplicates, this.EnableStemming, start, count, refiners, refinertoken,
                                    out retval);
                            });
                    }

                    // The below might not be required as we parse the string inside the DP
                    rootEl =
                        XDocument.Parse(
                            retval);
                }
            }
            catch (System.Threading.ThreadAbortException)
            {
                results = null;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                throw;
            }
            return results;
        }
        /// <summary>
        ///     Search & parse it to DMF results..
        /// </summary>
        /// <param name="currentFilter"></param>
        /// <param name="rootEl"></param>
        internal IDMFItemsCollection searchSQL(string sql, SearchFilter currentFilter, out XDocument rootEl, int start = 0, int count = 100, string refiners = "", string refinertoken = "", string sort = "", string location = "")
        {
            // The caller supplies the query text, sort and location, so this method ignores this
            // mask's Sort and Location and does not call QueryProcessing.
            rootEl = null;
            IDMFItemsCollection results = new DMFItemsCollection();
            try
            {
                // Configure the service based on the number of rows
                var retval = string.Empty;

                // With no refiners both row-count cases call SearchWithSortLocation with the given
                // start and count; with refiners and a count of zero the window is fixed at 0 to
                // 100.
                if (count == 0)
                {
                    if (string.IsNullOrEmpty(refiners))
                        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                        {
                            results = proxy.SearchWithSortLocation(currentFilter, this.ServerLocation, sql,
                                this.TrimDuplicates, this.EnableStemming, start, count, sort, location, out retval);
                        });
                    else
                        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                        {
                            results = proxy.SearchSPRefinersAndSortingLocation(currentFilter, this.ServerLocation, sql,
                                this.TrimDuplicates, this.EnableStemming, 0, 100, refiners, refinertoken,
                                sort, location, out retval);
                        });
                }
                else
                {
                    if (string.IsNullOrEmpty(refiners))
                        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                        {
                            results = proxy.SearchWithSortLocation(currentFilter, this.ServerLocation, sql,
                                this.TrimDuplicates,
                                this.EnableStemming, start, count, sort, location, out retval);
                        });
                    else
                        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                        {
                            results = proxy.SearchSPRefinersAndSortingLocation(currentFilter, this.ServerLocation, sql,
                                this.TrimDuplicates, this.EnableStemming, start, count, refiners, refinertoken,
                                sort, location, out retval);
                        });
                }
                // The below might not be required as we parse the string inside the DP
                rootEl =
                    XDocument.Parse(
                         retval);
            }
            catch (System.Threading.ThreadAbortException)
            {
                results = null;
            }
            catch (Exception ex)
            {
                // results is set to null here only for the record; the exception is rethrown, so
                // the caller never receives it.
                results = null;
                DMFUtilities.Trace.WriteError(ex);
                throw;
            }

            return results;
        }

        /// <summary>
        /// Prefers a copy made through the serializer; if that throws, it logs the error and falls
        /// back to the reflection based Clone.
        /// </summary>
        public SearchMask SerializeClone()
        {
            try
            {
                return (SearchMask)DMFUtilities.Serializer.CopyObject(this);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(
                    $"Error in ExecuteSearch. Could not copy via serialization, using clone. {ex}");
                return (SearchMask)Clone();
            }
        }

        /// <summary>
        /// Moves current control values from another mask onto matching controls here, matching on
        /// runtime type and Name; controls in from with no match are skipped. from.Controls must
        /// not be null.
        /// </summary>
        internal void CopyValues(SearchMask from)
        {
            foreach (var control in from.Controls)
            {
                var type = control.GetType();

                var controlClone = this.Controls.FirstOrDefault(c =>
                    c.GetType() == type && c.Name == control.Name);

                // Values travel as text: ValueToString on the source and SetDefaultValue on the
                // target, so the two control types must agree on that format.
                controlClone?.SetDefaultValue(control.ValueToString());
            }
        }

        /// <summary>
        /// Copies every public instance property that has a setter onto a new mask; IsScopedSearch
        /// has none and is derived again from the copied Location and HubSiteId.
        /// </summary>
        public object Clone()
        {
            var m = new SearchMask();

            foreach (var property in GetType().GetProperties(BindingFlags.Public |
                                                             BindingFlags.Instance | BindingFlags.IgnoreCase))
            {
                // The value is assigned as is, so list and dictionary properties such as Controls,
                // FileTypes and SelectedFields end up shared between the original and the clone.
                // Reading SelectedFields may also create it on the source first.
                var value = property.GetValue(this, null);
                var destinationProperty = m.GetType().GetProperty(property.Name,
                    BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
                if (destinationProperty != null)
                    try
                    {
                        if (destinationProperty.CanWrite)
                            destinationProperty.SetValue(m, value, null);
                    }
                    catch (Exception ex)
                    {
                        // A property that cannot be written is logged and skipped, so the clone
                        // may be partial but Clone does not throw for it.
                        DMFUtilities.Trace.WriteWarning(
                            $"Could not write property {destinationProperty.Name} : {ex}");
                    }
            }

            return m;
        }

        /// <summary>
        /// Turns a property selector into an equality check on two masks, using the given comparer
        /// or the type's default.
        /// </summary>
        private static Func<SearchMask, SearchMask, bool> Compare<T>(Func<SearchMask, T> selector,
            IEqualityComparer<T> comparer = null)
        {
            comparer = comparer ?? EqualityComparer<T>.Default;
            return (a, b) => comparer.Equals(selector(a), selector(b));
        }

        /// <summary>
        /// The cheap scalar checks IsMatch runs first; string checks without a comparer use default
        /// ordinal, case-sensitive equality, so null and an empty string differ. ServerLocation
        /// drops trailing slashes first, so "site/" and "site" match.
        /// </summary>
        private static readonly Func<SearchMask, SearchMask, bool>[] s_isMatchBasicChecks =
        {
            Compare(sm => sm.isLite),
            Compare(sm => sm.Name, StringComparer.Ordinal),
            Compare(sm => sm.scope),
            Compare(sm => sm.EnableStemming),
            Compare(sm => sm.TrimDuplicates),
            Compare(sm => sm.IgnoreFileTypeQuery),
            Compare(sm => sm.WhereQuery),
            Compare(sm => sm.DomainFriendlyName),
            Compare(sm => sm.LoginName),
            Compare(sm => sm.ServerLocation?.TrimEnd('/'), StringComparer.Ordinal)
        };

        /// <summary>
        /// Two masks match when their basic options agree, they hold the same control Type/Name
        /// pairs and file types, and, unless ignoreLocationRestrictions is set, the same Location
        /// and HubSiteId. Sort, StartRow, SelectedFields and RefinerList are not compared; a null
        /// argument always gives false.
        /// </summary>
        public static bool IsMatch(SearchMask a, SearchMask b, bool ignoreLocationRestrictions)
        {
            if (a == null || b == null)
                return false;

            // Run the basic/quick comparison checks first
            if (!s_isMatchBasicChecks.All(c => c(a, b)))
                return false;

            var controlsA = a.Controls ?? new List<ISearchControlDefinition>();
            var controlsB = b.Controls ?? new List<ISearchControlDefinition>();

            // Counts are compared first, then every control in a must have one in b with the same
            // Type and Name.
            if (controlsA.Count != controlsB.Count)
                return false;

            if (controlsA.Any(ca =>
                !b.Controls.Any(cb => cb.Type == ca.Type && cb.Name == ca.Name)))
                return false;

            var fileTypesA = a.FileTypes ?? new List<string>();
            var fileTypesB = b.FileTypes ?? new List<string>();

            if (fileTypesA.Count != fileTypesB.Count)
                return false;

            // Each type in a must occur in b, with equal counts; duplicates are not matched one to
            // one, so {"doc","doc"} matches {"doc","pdf"}.
            if (fileTypesA.Any(ta => fileTypesB.All(tb => ta != tb)))
                return false;

            // Some callers do not require further location restriction checks
            if (ignoreLocationRestrictions)
                return true;

            // Need additional location restriction checks now
            var locationA = a.Location?.TrimEnd('/') ?? string.Empty;
            // Trailing slashes are dropped and case is ignored, so "Site/Docs/" matches
            // "site/docs"; a null Location counts as empty.
            var locationB = b.Location?.TrimEnd('/') ?? string.Empty;

            if (!locationA.Equals(locationB, StringComparison.OrdinalIgnoreCase))
                return false;

            if (a.HubSiteId != b.HubSiteId)
                return false;

            return true;
        }

        #endregion Interfaces

        #region INotifyPropertyChanged Implementation

        /// <summary>
        /// CallerMemberName fills in the calling property's name when no name is passed.
        /// </summary>
        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Assigns and notifies only when the new value differs under the default equality
        /// comparer; it returns whether a change happened.
        /// </summary>
        protected bool SetField<T>(ref T field, T value, [CallerMemberName] string propertyName = null)
        {
            if (EqualityComparer<T>.Default.Equals(field, value))
                return false;

            field = value;
            this.OnPropertyChanged(propertyName);
            return true;
        }

        #endregion INotifyPropertyChanged Implementation
    }
}
