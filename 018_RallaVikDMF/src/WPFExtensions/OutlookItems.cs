/*
 * Wraps a batch of Outlook e-mail properties as IOutlookData items, asks for suggested filing
 * locations and writes the answers back onto the items. SetEmailProperties stores the folder,
 * store, namespace, tracking server and filing type, then builds ItemData through
 * OutlookItemsUtils. ProcessEmails then takes one of two paths: it serialises the items with
 * CreatePEFXML and calls the PEF service, or, when the first item is NormalOutlookData, it calls
 * the imported suggested-location providers. The Field XML that comes back is grouped by EntryId
 * into PefEntry objects and copied onto the matching items. AdditionalFields is state shared
 * between the two methods: ProcessEmails fills it, and CreatePEFXML merges it into every Field
 * element and then clears it.
 */
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.PEF;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.WPFExtensions.Utilities;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Runtime.InteropServices;
using System.Xml;
using System.Linq;
using System;
using System.Reflection;
using System.Threading.Tasks;



namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// State belongs to one batch at a time: each SetEmailProperties call replaces ItemData and
    /// AdditionalFields, and Dispose releases the Outlook namespace COM object passed in.
    /// </summary>
    public class OutlookItems : IDisposable, IOutlookItems
    {
        #region Global Outlook data and query holders
        /// <summary>
        /// Released through Marshal.ReleaseComObject in Dispose.
        /// </summary>
        private Object olNamespace;
        private List<String> autoDupCancelEntryIDs;
        private string folderId;
        private string storeID;
        /// <summary>
        /// Built by SetEmailProperties and read by ProcessEmails, CreatePEFXML and GetPEFXMLFields,
        /// so SetEmailProperties or the ItemData setter has to run before them.
        /// </summary>
        private IList<IOutlookData> itemData;
        /// <summary>
        /// Null or empty values read back as "From" and "To" through the IncomingFieldCondition and
        /// OutgoingFieldCondition getters.
        /// </summary>
        private string incomingFieldCondition;
        private string outgoingFieldCondition;
        /// <summary>
        /// Extra key/value pairs that CreatePEFXML writes as attributes on every Field element and
        /// then clears; ProcessEmails re-adds Condition and RetainExistingPEFLocation before each
        /// service call.
        /// </summary>
        private IDictionary<string, string> additionalFields = null;
        /// <summary>
        /// Kept from SetEmailProperties so that SetItemData can pick the IOutlookData subtype;
        /// ProcessEmails works from its own trackingServer argument instead.
        /// </summary>
        private string trackingServer;
        private string predictiveFilingType;
        #endregion

        /// <summary>
        /// MEF fills this when the constructor calls SatisfyImportsOnce; NonShared gives this
        /// instance its own provider objects, and the metadata dictionary is what the support
        /// filter reads.
        /// </summary>
        [ImportMany(RequiredCreationPolicy = CreationPolicy.NonShared)]
        private IEnumerable<Lazy<ISuggestedLocationProvider, IDictionary<string, object>>> SuggestedLocationProviders { get; set; }

        /// <summary>
        /// Filtered through ExtensibilityUtility.GetSupportedImports; ProcessEmails enumerates this
        /// when the batch is NormalOutlookData.
        /// </summary>
        public IEnumerable<ISuggestedLocationProvider> SupportedSuggestedLocationProviders
        {
            get
            {
                return ExtensibilityUtility.GetSupportedImports<ISuggestedLocationProvider>(this.SuggestedLocationProviders);
            }
        }

        public IList<IOutlookData> ItemData
        {
            get { return this.itemData; }
            set { this.itemData = value; }
        }

        #region IOutlookItems Members
        /// <summary>
        /// Never returns null or empty: after the setter is given "" or null, the getter yields
        /// "To", just as IncomingFieldCondition yields "From".
        /// </summary>
        public string OutgoingFieldCondition
        {
            get
            {
                if(String.IsNullOrEmpty(outgoingFieldCondition))
                {
                    return "To";
                }
                return outgoingFieldCondition;
            }
            set { this.outgoingFieldCondition = value; }
        }

        public string IncomingFieldCondition
        {
            get 
            {
                if(String.IsNullOrEmpty(incomingFieldCondition))
                {
                    return "From";
                }
                return incomingFieldCondition;
            }
            set { this.incomingFieldCondition = value; }
        }

        public IDictionary<string, string> AdditionalFields
        {
            get { return this.additionalFields; }
            set { this.additionalFields = value; }
        }
        #endregion

        #region Constructors
        /// <summary>
        /// Imports are composed right away, so every instance has its providers, including
        /// instances that Clone creates.
        /// </summary>
        public OutlookItems()
        {
            RallaVik.DMF.WPFExtensions.Utilities.ExtensibilityUtility.SatisfyImportsOnce(this);
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Prepares the instance for ProcessEmails. The context fields are assigned first because
        /// SetItemData reads trackingServer and predictiveFilingType. ItemData and AdditionalFields
        /// are then replaced with new empty collections, which drops any earlier batch, and one
        /// IOutlookData is built for each non-null entry.
        /// </summary>
        public void SetEmailProperties(IList<IEmailProperties> emailProps, string folderId, Object olNamespace, string storeId, string trackingServer, string predictiveFilingType)
        {
            this.FolderId = folderId;
            this.StoreId = storeId;
            this.OlNamespace = olNamespace;
            this.trackingServer = trackingServer;
            this.predictiveFilingType = predictiveFilingType;
            this.ItemData = new List<IOutlookData>();
            this.AdditionalFields = new Dictionary<string, string>();
            SetItemDataList(emailProps);
        }

        public object OlNamespace
        {
            get { return olNamespace; }
            set { olNamespace = value; }
        }

        public List<String> AutoDupCancelEntryIDs
        {
            get { return autoDupCancelEntryIDs; }
            set { autoDupCancelEntryIDs = value; }
        }

        public string FolderId
        {
            get { return folderId; }
            set { folderId = value; }
        }

        public string StoreId
        {
            get { return storeID; }
            set { storeID = value; }
        }

        /// <summary>
        /// Null entries are skipped, so ItemData can be shorter than emailProps; the remaining
        /// items keep their order.
        /// </summary>
        private void SetItemDataList(IList<IEmailProperties> emailProps)
        {

            foreach (IEmailProperties emailProp in emailProps)
            {
                if (emailProp != null)
                {
                    ItemData.Add(this.SetItemData(emailProp));
                }
            }
        }

        /// <summary>
        /// The type comes from OutlookItemsUtils.InstantiateType: without a tracking server the
        /// result is NormalOutlookData, and that later sends ProcessEmails down the provider path.
        /// </summary>
        private IOutlookData SetItemData(IEmailProperties emailProp)
        {
            return OutlookItemsUtils.InstantiateType(emailProp, this.trackingServer, this.predictiveFilingType);
        }

        /// <summary>
        /// Builds a single wrapper with the same factory as SetItemData, without adding it to
        /// ItemData.
        /// </summary>
        public IOutlookData InstantiateType(IEmailProperties emailProps , string trackingServer, string predictingFilingType)
        {
            return OutlookItemsUtils.InstantiateType(emailProps, trackingServer, this.predictiveFilingType);
        }

        /// <summary>
        /// Runs ProcessEmails on the thread pool; the continuation hands the finished task and tcs
        /// to TaskUtility.RemoteTaskContinuation.
        /// </summary>
        public void ProcessEmailsAsync(string fieldCondition, string trackingServer, string retainExistingPEFLocation, bool isAutomaticFiling, IRemoteTaskCompletionSource tcs = null)
        {
            var t = System.Threading.Tasks.Task.Run(() => { return this.ProcessEmails(fieldCondition, trackingServer, retainExistingPEFLocation, isAutomaticFiling); })
            .ContinueWith(task => { TaskUtility.RemoteTaskContinuation(task, tcs); });
            // Blocks until the continuation has run, so the caller's thread is held for the whole
            // of the processing and the method returns only afterwards.
            System.Threading.Tasks.Task.WaitAll(t);
        }

        /// <summary>
        /// Returns only the items whose matched entry came from an ExistingTag="1" node, while
        /// every other matched item is still updated in place. A NotImplementedException empties
        /// the list; any other exception is logged and the list built so far is returned.
        /// </summary>
        public IList<IOutlookData> ProcessEmails(string fieldCondition, string trackingServer, string retainExistingPEFLocation, bool isAutomaticFiling)
        {
            string trackingTagXML;
            string itemsXml;
            
            IList<IOutlookData> taggedEmails = new List<IOutlookData>();

            try
            {
                // Nothing happens unless a tracking server is given or the provider imports are
                // non-null; otherwise an empty list comes back and no item changes.
                if (!String.IsNullOrEmpty(trackingServer) || this.SupportedSuggestedLocationProviders != null)
                {
                    // Both keys are upserted rather than added, because CreatePEFXML clears the
                    // dictionary after each use and a caller may also have set them.
                    if (this.additionalFields == null)
                    {
                        this.additionalFields = new Dictionary<string, string>();
                    }

                    if (this.additionalFields.ContainsKey("Condition"))
                    {
                        this.additionalFields["Condition"] = fieldCondition;
                    }
                    else
                    {
                        this.additionalFields.Add("Condition", fieldCondition);
                    }

                    if (this.additionalFields.ContainsKey("RetainExistingPEFLocation"))
                    {
                        this.additionalFields["RetainExistingPEFLocation"] = retainExistingPEFLocation;
                    }
                    else
                    {
                        this.additionalFields.Add("RetainExistingPEFLocation", retainExistingPEFLocation);
                    }

                    // Stays empty if neither path produces XML, and then the parsing and the two
                    // settings calls below are skipped.
                    trackingTagXML = String.Empty;

                    // The first item decides the path for the whole batch. Anything other than
                    // NormalOutlookData goes to the PEF service, and so does an empty ItemData,
                    // where FirstOrDefault returns null and CreatePEFXML's First() then throws
                    // into the outer catch. NormalOutlookData goes to the local providers.
                    if (!(itemData.FirstOrDefault() is NormalOutlookData))
                    {
                        bool canExecuteGetSuggestedLocations = false;
                        // For automatic filing the service is called only if at least one item
                        // reports CanExecuteGetSuggestedLocations for this server; manual filing
                        // always calls it.
                        if (isAutomaticFiling)
                        {
                            canExecuteGetSuggestedLocations = itemData.Any(x => x.CanExecuteGetSuggestedLocations(trackingServer));
                        }
                        else
                        {
                            canExecuteGetSuggestedLocations = true;
                        }

                        if (canExecuteGetSuggestedLocations)
                        {
                            // CreatePEFXML also clears additionalFields, so the Condition and
                            // RetainExistingPEFLocation entries added above are used up here.
                            itemsXml = this.CreatePEFXML(this.ItemData);
                            DMFUtilities.Trace.WriteInformation(string.Format("PEF XML {0}", itemsXml));
                            // trackingTagXML is assigned inside the channel lambda, and the code
                            // below reads that captured variable once RunOnChannel returns.
                            ServiceClient.PEFService.RunOnChannel(proxy => { trackingTagXML = proxy.GetSuggestedLocations(trackingServer, itemsXml); });
                        }
                    }
                    else
                    {
                        // Each provider's result replaces the previous one, so the XML kept is the
                        // one from the last provider enumerated.
                        foreach (var provider in SupportedSuggestedLocationProviders)
                        {
                            trackingTagXML = provider.GetSuggestedLocations(itemData);
                        }
                    }

                    if (!String.IsNullOrEmpty(trackingTagXML))
                    {
                        // If the XML is malformed, LoadXml throws into the outer catch and every
                        // item is left unchanged.
                        var ttXmlDoc = new XmlDocument();
                        ttXmlDoc.LoadXml(trackingTagXML);

                        List<PefEntry> tags = new List<PefEntry>();

                        // Groups the Field nodes by EntryId, and a node with an empty EntryId goes
                        // under the key "Draft". For example, nodes with EntryId A, A and "" give
                        // A with 2 nodes and Draft with 1 node.
                        IDictionary<string, IList<XmlNode>> mapper = new Dictionary<string, IList<XmlNode>>();
                        foreach (XmlNode node in ttXmlDoc.SelectNodes("//Field"))
                        {
                            try
                            {
                                // When a node has no EntryId attribute, GetNamedItem returns null
                                // and reading Value throws; that node alone is logged and skipped.
                                string entryID = node.Attributes.GetNamedItem("EntryId").Value;
                                if (string.IsNullOrEmpty(entryID)) { entryID = "Draft"; }
                                IList<XmlNode> nodes = new List<XmlNode>();
                                if (mapper.ContainsKey(entryID))
                                {
                                    nodes = mapper[entryID];
                                }
                                else
                                {
                                    mapper[entryID] = nodes;
                                }
                                nodes.Add(node);
                            } catch (Exception ex)
                            {
                                DMFUtilities.Trace.WriteWarning(string.Format("Unable to process suggested location - {0}: {1}", node.OuterXml, ex));
                            }
                        }
                        // One PefEntry is built per EntryId group, and the "Draft" key is turned
                        // back into an empty EntryId so that it matches items without an EntryId.
                        foreach (KeyValuePair<string, IList<XmlNode>> entry in mapper)
                        {
                            int pefIndex = 1;
                            PefEntry tag = new PefEntry
                            {
                                EntryId = entry.Key == "Draft" ? string.Empty : entry.Key,
                                TagIdIndex = pefIndex
                            };

                            foreach (XmlNode node in entry.Value)
                            {
                                // For NormalOutlookData, each node adds a suggestion and
                                // overwrites the saved web app URL, display name and library, so
                                // the last node of a group sets those values.
                                if (itemData.FirstOrDefault() is NormalOutlookData)
                                {
                                    // Suggestions are keyed by ListFullUrl, so the same URL twice
                                    // within one group makes Dictionary.Add throw, and that
                                    // exception reaches the outer catch.
                                    tag.SuggestedLocations.Add(node.Attributes.GetNamedItem("ListFullUrl").Value, node.Attributes.GetNamedItem("UrlDisplayName").Value);

                                    // An absent or empty WebAppUrl is derived from ListFullUrl
                                    // through GetPathAuthority.
                                    if (node.Attributes.GetNamedItem("WebAppUrl") == null || (node.Attributes.GetNamedItem("WebAppUrl") != null && string.IsNullOrEmpty(node.Attributes.GetNamedItem("WebAppUrl").Value)))
                                    {
                                        tag.SavedWebAppUrl = DMFUtilities.DMFStringProcessing.GetPathAuthority(node.Attributes.GetNamedItem("ListFullUrl").Value);
                                    }
                                    else
                                    {
                                        tag.SavedWebAppUrl = node.Attributes.GetNamedItem("WebAppUrl").Value;
                                    }

                                    // The display name falls back to ListFullUrl when
                                    // UrlDisplayName is empty.
                                    tag.SavedUrlDisplayName = string.IsNullOrEmpty(node.Attributes.GetNamedItem("UrlDisplayName").Value) ? node.Attributes.GetNamedItem("ListFullUrl").Value : node.Attributes.GetNamedItem("UrlDisplayName").Value;
                                    tag.SavedLibraryName = node.Attributes.GetNamedItem("LibraryName").Value;
                                }
                                else  
                                {
                                    // ExistingTag="1" marks a location the item is already filed
                                    // under: it fills TagId and the saved location rather than
                                    // adding a suggestion, and it marks the entry for the returned
                                    // list. Any other value adds the node as a suggestion.
                                    if(node.Attributes.GetNamedItem("ExistingTag").Value == "1")
                                    {
                                        tag.ExistingTag = true;
                                        tag.TagId = node.Attributes.GetNamedItem("ExistingTagId").Value;
                                        tag.SavedLocation = node.Attributes.GetNamedItem("ListFullUrl").Value;
                                        tag.SavedLibraryName = node.Attributes.GetNamedItem("LibraryName").Value;
                                        tag.SavedUrlDisplayName = string.IsNullOrEmpty(node.Attributes.GetNamedItem("UrlDisplayName").Value) ? node.Attributes.GetNamedItem("ListFullUrl").Value : node.Attributes.GetNamedItem("UrlDisplayName").Value;
                                        if (node.Attributes.GetNamedItem("WebAppUrl") == null || (node.Attributes.GetNamedItem("WebAppUrl") != null && string.IsNullOrEmpty(node.Attributes.GetNamedItem("WebAppUrl").Value)))
                                        {
                                            tag.SavedWebAppUrl = DMFUtilities.DMFStringProcessing.GetPathAuthority(tag.SavedLocation);
                                        }
                                        else
                                        {
                                            tag.SavedWebAppUrl = node.Attributes.GetNamedItem("WebAppUrl").Value;
                                        }
                                        tag.ShowSuggestedLocations = true;
                                    } else
                                    {
                                        tag.SuggestedLocations.Add(node.Attributes.GetNamedItem("ListFullUrl").Value, node.Attributes.GetNamedItem("UrlDisplayName").Value);
                                        if (node.Attributes.GetNamedItem("WebAppUrl") == null || (node.Attributes.GetNamedItem("WebAppUrl") != null && string.IsNullOrEmpty(node.Attributes.GetNamedItem("WebAppUrl").Value)))
                                        {
                                            tag.SavedWebAppUrl = DMFUtilities.DMFStringProcessing.GetPathAuthority(node.Attributes.GetNamedItem("ListFullUrl").Value);
                                        }
                                        else
                                        {
                                            tag.SavedWebAppUrl = node.Attributes.GetNamedItem("WebAppUrl").Value;
                                        }
                                    }
                                }
                                tags.Add(tag);
                                pefIndex++;
                            }
                        }

                                // Copies the first PefEntry whose EntryId equals the item's onto
                                // the item. Errors are caught per item, so one bad item does not
                                // stop the others.
                                foreach (IOutlookData item in this.ItemData)
                                {
                                    try
                                    {
                                        IEnumerable<PefEntry> entries = tags.Where(t => t.EntryId == item.EntryId);
                                        if (entries != null && entries.Count() > 0)
                                        {
                                            PefEntry tag = entries.FirstOrDefault();
                                            item.SuggestedLocations = tag.SuggestedLocations;
                                            item.ExistingTagId = tag.TagId;
                                            item.SavedLocation = tag.SavedLocation;
                                            item.SavedLibraryName = tag.SavedLibraryName;
                                            item.UrlDisplayName = tag.SavedUrlDisplayName;
                                            item.WebAppUrl = tag.SavedWebAppUrl;
                                            item.ShowSuggestedLocations = true;
                                            item.TrackingTagXML = trackingTagXML;
                                            // Only items with an existing tag id have their saved
                                            // path checked with the service; other items keep
                                            // their earlier IsExistingTagIdInvalid, which is then
                                            // copied into ReplaceInvalidTagLocation.
                                            if (!string.IsNullOrEmpty(item.ExistingTagId))
                                            {
                                                ServiceClient.PEFService.RunOnChannel(proxy => { item.IsExistingTagIdInvalid = !proxy.IsPathValid(item.SavedLocation); });
                                            }
                                            item.ReplaceInvalidTagLocation = item.IsExistingTagIdInvalid;

                                            // Only entries built from an ExistingTag node put the
                                            // item into the returned list.
                                            if (tag.ExistingTag)
                                            {
                                                taggedEmails.Add(item);
                                            }
                                             
                                            // The licence flag and expiry date are read from
                                            // attributes of a Field node and converted with
                                            // Convert. A missing node or a bad value is caught by
                                            // the per-item handler after the other properties have
                                            // already been set.
                                            if (item is NormalOutlookData)
                                            {
                                                (item as NormalOutlookData).HasLicence = System.Convert.ToBoolean(ttXmlDoc.SelectSingleNode("Field").Attributes["licenceactivated"].Value);
                                                (item as NormalOutlookData).LicenceExpiryDate = System.Convert.ToDateTime(ttXmlDoc.SelectSingleNode("Field").Attributes["licenceexpirydate"].Value);
                                            }
                                        }
                                        else
                                        {
                                            // An item with no answer is reset to empty suggestions
                                            // and no saved location, but it is still marked to
                                            // show suggestions.
                                            item.SavedLocation = string.Empty;
                                            item.UrlDisplayName = string.Empty;
                                            item.SuggestedLocations = new Dictionary<string, string>();
                                            item.ShowSuggestedLocations = true;
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        DMFUtilities.Trace.WriteError("GetTrackingTags - Setting TrackingTagXMLs - " + ex.ToString());
                                    }
                                }

                            // Both settings calls send the same tag XML to the tracking server,
                            // after all the items have been updated.
                            ServiceClient.PEFService.RunOnChannel(proxy => { proxy.SetUserDefinedTagSettings(trackingServer, trackingTagXML); });
                            ServiceClient.PEFService.RunOnChannel(proxy => { proxy.SetCustomTagPrefix(trackingServer, trackingTagXML); });
                    }
                }
            }
            catch (NotImplementedException)
            {
                // Treated as no result, so the caller gets an empty list.
                taggedEmails.Clear();
            }
            catch (Exception err)
            {
                DMFUtilities.Trace.WriteError(err.ToString());
            }

            return taggedEmails;
        }

        /// <summary>
        /// Builds a Fields element with one Field per item. Attributes come from three layers
        /// applied in order, the later ones winning: the item's own SetOutlookDataProperties
        /// output, then AdditionalFields, then fixed keys from the item's saved state. The list has
        /// to be non-empty, or First() throws, and additionalFields has to be non-null.
        /// </summary>
        public string CreatePEFXML(IList<IOutlookData> itemDataObj)
        {
            XmlDocument pefXMLDoc = new XmlDocument();
            
            XmlNode pefXMLfieldNode = pefXMLDoc.CreateNode(XmlNodeType.Element, "", "Fields", "");

            XmlAttribute fieldAttribute = pefXMLDoc.CreateAttribute("PEFType");
            // A single PEFType, the runtime type name of the first item, covers the whole batch.
            fieldAttribute.Value = itemDataObj.First().GetType().ToString();
            pefXMLfieldNode.Attributes.Append(fieldAttribute);

            pefXMLDoc.AppendChild(pefXMLfieldNode);

            foreach (IOutlookData emailData in itemDataObj)
            {
                // Condition defaults to "From" when absent; for example, with Condition "To" each
                // item builds its properties under "To".
                string fieldCondition = this.additionalFields.ContainsKey("Condition") ? this.additionalFields["Condition"] : "From";
                IDictionary<string, string> collection = emailData.SetOutlookDataProperties(fieldCondition);

                XmlNode pefXMLNode = pefXMLDoc.CreateNode(XmlNodeType.Element, "", "Field", "");
                pefXMLNode.InnerText = String.Empty;

                pefXMLfieldNode.AppendChild(pefXMLNode);

                foreach (KeyValuePair<string, string> values in this.AdditionalFields)
                {
                    if (collection.ContainsKey(values.Key))
                    {
                        collection[values.Key] = values.Value;
                    }
                    else
                    {
                        collection.Add(values.Key, values.Value);
                    }
                }

                //Perform additional checks
                if (collection.ContainsKey("ListFullUrl"))
                {
                    collection["ListFullUrl"] = emailData.SavedLocation;
                }
                else
                {
                    collection.Add("ListFullUrl", emailData.SavedLocation);
                }

                if (collection.ContainsKey("LibraryName"))
                {
                    collection["LibraryName"] = emailData.SavedLibraryName;
                }
                else
                {
                    collection.Add("LibraryName", emailData.SavedLibraryName);
                }

                if (collection.ContainsKey("UrlDisplayName"))
                {
                    collection["UrlDisplayName"] = emailData.UrlDisplayName;
                }
                else
                {
                    collection.Add("UrlDisplayName", emailData.UrlDisplayName);
                }

                if (collection.ContainsKey("WebAppUrl"))
                {
                    collection["WebAppUrl"] = emailData.WebAppUrl;
                }
                else
                {
                    collection.Add("WebAppUrl", emailData.WebAppUrl);
                }

                // A fresh GUID is made for each Field on every call, so the same item gets a
                // different RowGuid each time it is serialised.
                if (collection.ContainsKey("RowGuid"))
                {
                    collection["RowGuid"] = Guid.NewGuid().ToString();
                }
                else
                {
                    collection.Add("RowGuid", Guid.NewGuid().ToString());
                }

                // ExistingTagId and NewTagId are written only when non-empty; otherwise whatever
                // the item's own collection held for those keys is kept.
                if (!String.IsNullOrEmpty(emailData.ExistingTagId))
                {
                    if (collection.ContainsKey("ExistingTagId"))
                    {
                        collection["ExistingTagId"] = emailData.ExistingTagId;
                    }
                    else
                    {
                        collection.Add("ExistingTagId", emailData.ExistingTagId);
                    }
                }

                if (!String.IsNullOrEmpty(emailData.NewTagId))
                {
                    if (collection.ContainsKey("NewTagId"))
                    {
                        collection["NewTagId"] = emailData.NewTagId;
                    }
                    else
                    {
                        collection.Add("NewTagId", emailData.NewTagId);
                    }
                }

                if (collection.ContainsKey("ReplaceInvalidTagLocation"))
                {
                    collection["ReplaceInvalidTagLocation"] = emailData.ReplaceInvalidTagLocation.ToString();
                }
                else
                {
                    collection.Add("ReplaceInvalidTagLocation", emailData.ReplaceInvalidTagLocation.ToString());
                }

                // Both branches take the value from DMFSettings, replacing the
                // RetainExistingPEFLocation that ProcessEmails put into AdditionalFields.
                if (collection.ContainsKey("RetainExistingPEFLocation"))
                {
                    collection["RetainExistingPEFLocation"] = DMFUtilities.DMFSettings.Current.RetainExistingPEFLocation.Value.ToString();
                }
                else
                {
                    collection.Add("RetainExistingPEFLocation", DMFUtilities.DMFSettings.Current.RetainExistingPEFLocation.Value.ToString());
                }

                // Keys become attribute names, so a key that is not a valid XML name makes
                // CreateAttribute throw.
                foreach (KeyValuePair<string, string> keyValue in collection)
                {
                    XmlAttribute attribute = pefXMLDoc.CreateAttribute(keyValue.Key);
                    attribute.Value = keyValue.Value;
                    pefXMLNode.Attributes.Append(attribute);
                }
            }

            // Clearing here means AdditionalFields applies to a single CreatePEFXML call only.
            this.additionalFields.Clear();
            return pefXMLDoc.DocumentElement.OuterXml;
        }

        /// <summary>
        /// Parses tag XML and, for each Field whose EntryId matches an item in ItemData, copies
        /// ExistingTagId and NewTagId onto that item and returns it in document order. Unmatched
        /// Fields are skipped, and a Field that lacks one of these attributes throws, since nothing
        /// here catches.
        /// </summary>
        public IList<IOutlookData> GetPEFXMLFields(string trackingTagXML)
        {
            IList<IOutlookData> fields = new List<IOutlookData>();

            XmlDocument pefXMLDoc = new XmlDocument();
            pefXMLDoc.LoadXml(trackingTagXML);

            foreach (XmlNode node in pefXMLDoc.SelectNodes("//Field"))
            {
                IOutlookData outlookData = this.itemData.Where(i => i.EntryId == node.Attributes.GetNamedItem("EntryId").Value).FirstOrDefault();

                if (outlookData != null)
                {
                    fields.Add(outlookData);

                    outlookData.ExistingTagId = node.Attributes.GetNamedItem("ExistingTagId").Value;
                    outlookData.NewTagId = node.Attributes.GetNamedItem("NewTagId").Value;
                }
            }

            return fields;
        }

        /// <summary>
        /// Makes a shallow copy through reflection: each public instance property that the new
        /// object can write gets the same value, so ItemData, AdditionalFields and OlNamespace
        /// become shared references. Fields with no such property, such as trackingServer and
        /// predictiveFilingType, stay at their defaults. The read-only provider list is skipped,
        /// and the clone has its own imports from its constructor.
        /// </summary>
        public Object Clone()
        {
            OutlookItems clonedObject = new OutlookItems();

            foreach (PropertyInfo prop in this.GetType().GetProperties(BindingFlags.IgnoreCase | BindingFlags.Public | BindingFlags.Instance))
            {
                Object value = prop.GetValue(this, null);
                PropertyInfo clonedProp = clonedObject.GetType().GetProperty(prop.Name, BindingFlags.IgnoreCase | BindingFlags.Public | BindingFlags.Instance);
                if (clonedProp != null)
                {
                    try
                    {
                        if (clonedProp.CanWrite)
                            clonedProp.SetValue(clonedObject, value, null);
                    }
                    catch
                    {
                        DMFUtilities.Trace.WriteWarning("Could not write property " + clonedProp.Name);
                    }
                }
            }
            return clonedObject;
        }
        #endregion

        #region IDisposable Members
        /// <summary>
        /// Releases the COM namespace once, and setting it to null makes a second Dispose do
        /// nothing. A clone holds the same object, so disposing either instance releases it for
        /// both.
        /// </summary>
        public void Dispose()
        {
            if (olNamespace != null)
            {
                Marshal.ReleaseComObject(olNamespace);
                olNamespace = null;
            }
        }
        #endregion    
    }
}
