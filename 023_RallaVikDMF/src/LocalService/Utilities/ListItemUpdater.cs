/*
 * Updates the field values of one SharePoint list item, a file or a folder, from an XML document
 * of property elements, using the client object model. Setting ItemProperties filters that XML
 * down to the editable properties. Update then resolves a content type id, loads that content
 * type's fields and the list, web and item data in one round trip, optionally checks the file out,
 * writes each value through a setter chosen by field type, and commits with Item.Update and
 * ExecuteQuery. DateTime values whose field names clash with ListItem properties are held back and
 * applied in a second commit. User values are resolved to names through batched REST queries, and
 * missing taxonomy labels are created in the term store. A failure after checkout undoes the
 * checkout and rethrows, while success checks the file in, following a rename if FileLeafRef
 * changed.
 */
using List = Microsoft.SharePoint.Client.List;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Xml.Linq;

using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.Types.Utilities;
using RallaVik.SharePoint.WebServices.Core;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Utilities;
using Microsoft.SharePoint.Client.Taxonomy;
using TaxonomyField = RallaVik.DMF.ServiceTypes.Rest.TaxonomyField;
using ListItem = Microsoft.SharePoint.Client.ListItem;


namespace RallaVik.DMF.LocalService.Utilities
{
#nullable enable
    /// <summary>
    /// Helper class containing logic to handle ListItem updates for files or folders..
    /// </summary>
    internal sealed partial class ListItemUpdater : IDisposable
    {
        #region Class SharePointConstants

        /// <summary>
        /// Holds the field names and editability rules used both when the XML is filtered and when
        /// a property is matched to a server field.
        /// </summary>
        private static class SharePointConstants
        {
            internal const string ContentType = "ContentType";
            internal const string ContentTypeId = "ContentTypeId";
            internal const string FileLeafRef = "FileLeafRef";
            /// <summary>
            /// Private because it is only consulted through NonEditableFieldNames.
            /// </summary>
            private const string Id = "ID";

            /// <summary>
            /// Rejects blank names and any name in NonEditableFieldNames, using exact,
            /// case-sensitive matching. A name that passes is editable when its id is missing or
            /// the empty Guid. Otherwise its lowercased id must not appear in NonEditableFieldIds.
            /// For example, name "Title" with id "" gives true, and name "ContentType" gives false
            /// whatever its id.
            /// </summary>
            internal static bool IsFieldEditable(string? fieldName, string fieldId)
            {
                if (string.IsNullOrWhiteSpace(fieldName))
                {
                    return false;
                }

                if (NonEditableFieldNames.Any(n => n == fieldName))
                {
                    return false;
                }

                if (string.IsNullOrWhiteSpace(fieldId))
                {
                    return true;
                }

                // The listed ids are lowercase and == is ordinal, so the id is lowercased first.
                // Guid.ToString uses lowercase, so the empty Guid's text matches here in the same
                // way.
                string fieldIdLower = fieldId.ToLowerInvariant();
                if (fieldIdLower == Guid.Empty.ToString())
                {
                    return true;
                }

                return NonEditableFieldIds.All(id => id != fieldIdLower);
            }
            
            /// <summary>
            /// These four internal names all lead to SetFilenameField, which always writes
            /// FileLeafRef, so a value sent for "BaseName" or "LinkFilename" renames the file in
            /// the same way as one sent for FileLeafRef.
            /// </summary>
            internal static bool IsFileNameField(string fieldName)
            {
                if(fieldName == FileLeafRef || fieldName == "LinkFilenameNoMenu" || fieldName == "LinkFilename" || fieldName == "BaseName")
                {
                    return true;
                }

                return false;
            }

            /// <summary>
            /// Compared by exact name in IsFieldEditable; properties with these names are dropped
            /// from the update list before any field lookup.
            /// </summary>
            private static IEnumerable<string> NonEditableFieldNames { get; } =
                new[] { Id, ContentType, "TaxCatchAll", "TaxCatchAllLabel" };

            /// <summary>
            /// Lowercase ids compared against lowercased field ids; a field listed here is never
            /// written even when the XML names it under an editable-looking name.
            /// </summary>
            private static IEnumerable<string> NonEditableFieldIds { get; } = new[]
            {
                //Default Content Type Columns
                "6b4e226d-3d88-4a36-808d-a129bf52bccf", //Folder Child Count
                "26d0756c-986a-48a7-af35-bf18ab85ff4a", //Item Child Count
                "c101c3e7-122d-4d4d-bc34-58e94a38c816", //Approval Status
                "43bdd51b-3c5b-4e78-90a8-fb2087f71e70", //_CommentCount
                "fdc3b2ed-5bf2-4835-a4bc-b885f3396a61", //_CommentFlags
                "7841bf41-43d0-4434-9f50-a673baef7631", //_ModerationComments
                "dce8262a-3ae9-45aa-aab4-83bd75fb738a", //Rating
                "c042a256-787d-4a6f-8a8a-cf6ab767f12d", //MetaInfo
                "8c06beca-0777-48f7-91c7-6da68bc07b69", //Label
                //Site Pages 
                "998b5cff-4a35-47a7-92f3-3914aa6aa4a2", //CanvasContent1        
                "d31655d1-1d5b-4511-95a1-7a09e9b75bf2", //CanvasContent2
                "7177cfc7-f399-4d4d-905d-37dd51bc90bf", //CanvasContent3
                "56605df6-8fa1-47e4-a04c-5b384d59609f", //CanvasContent4        
                "94f89715-e097-4e8b-ba79-ea02aa8b7adb", //CanvasContent5
                "960ff01f-2b6d-4f1b-9c3f-e19ad8927341", //ClientSideApps    
                "30bb605f-5bae-48fe-b4e3-1f81d9772af9", //CncultExperience
                "1d22ea11-1e32-424e-89ab-9fedbadb6ce1", //LayoutWebpartsContent    
                "50a54da4-1528-4e67-954a-e2d24f1e9efb", //LikesCount    
                "b824e17e-a1b3-426e-aecf-f0184d900485", //Metatags    
                "173f76c8-aebd-446a-9bc9-769a2bd2c18f", //ParentVersionStamp    
                "687c7f94-686a-42d3-9b67-2782eac4b4f8", //PublishedData        
                "28cf69c5-fa48-462a-b5cd-27b6f9d2bd5f", //PublishingStartDate    
                "ca4addac-796f-4b23-b093-d2a3f65c0774", //RootVersionStamp        
                "d4e44a66-ee3a-4d02-88c9-4ec5ff3f4cd5", //SeoAltTags    
                "ba3c27ee-4791-4867-8821-ff99000bac98", //SeoBrowserTitle    
                "c5c4b81c-f1d9-4b43-a6a2-090df32ebb68", //SeoMetaDescription    
                "dddd2420-b270-4735-93b5-92b713d0944d", //VariationGroupId    
                "105f76ce-724a-4bba-aece-f81f2fce58f5", //VariationRelationshipLinks    
                "423874f8-c300-4bfb-b7a1-42e2159e3b19", //VariationRelationships    
                "6d2c4fde-3605-428e-a236-ce5f3dc2b4d4", //VariationsErrorCount2013    
                "4b7403de-8d94-43e8-9f0f-137a3e298126" //VariationsErrorCount2016
            };
        }
        #endregion Class SharePointConstants

        #region Properties
        /// <summary>
        /// Set by the first Dispose call so later calls return at once.
        /// </summary>
        private bool _disposed;
        /// <summary>
        /// The raw XML as assigned; GetContentTypeNameFromItemProperties reads this unfiltered
        /// copy.
        /// </summary>
        private XDocument _itemProperties = new XDocument();
        /// <summary>
        /// Only the property elements that passed IsFieldEditable; rebuilt on every ItemProperties
        /// assignment and read by UpdateInternal and SetFieldValues.
        /// </summary>
        private IList<XElement> _itemPropertiesCollection = new List<XElement>();

        /// <summary>
        /// Correlates trace messages and REST requests for one update; can be replaced by callers
        /// through RequestId.
        /// </summary>
        private Guid _requestId = Guid.NewGuid();
        /// <summary>
        /// True only in the constructor that builds its own context, so Dispose never disposes a
        /// context supplied by a caller.
        /// </summary>
        private readonly bool _disposeClientContextOnDispose = false;
        #endregion Properties

        #region ItemProperties
        /// <summary>
        /// ListItem Fields to update in the form of an XML document.
        /// </summary>
        public XDocument ItemProperties
        {
            get { return _itemProperties; }
            set
            {
                // A null assignment leaves an empty collection, because GetPropertyValuesForUpdate
                // returns an empty list for null input.
                _itemProperties = value;
                _itemPropertiesCollection.Clear();
                _itemPropertiesCollection = GetPropertyValuesForUpdate(_itemProperties);
            }
        }
        #endregion ItemProperties

        #region RequestId
        /// <summary>
        /// Identifier used for logging purposes.
        /// </summary>
        public Guid RequestId
        {
            get { return _requestId; }
            set
            {
                // Logs before assigning so the trace shows both the old and the new id.
                DMFUtilities.Trace.WriteInformation($"RequestId Change from:{_requestId} to {value}");
                _requestId = value;
            }
        }
        #endregion RequestId

        #region HandleCheckoutCheckin
        /// <summary>
        /// Flag indicating whether the ListItemUpdater should attempt a checkout/update/checkin process.
        /// Note, this should generally only be set to false for folder item updates.
        /// </summary>
        public bool HandleCheckoutCheckin { get; set; }

        #endregion HandleCheckoutCheckin

        #region Private Properties
        /// <summary>
        /// SharePoint ClientContext targeting the Web parent of the target List.
        /// </summary>
        internal ClientContext Context { get; }
        /// <summary>
        /// Target SharePoint List for the update operation.
        /// </summary>
        internal List List { get; }
        /// <summary>
        /// Target SharePoint File for the update operation.
        /// </summary>
        private Microsoft.SharePoint.Client.File? File { get; set; }
        /// <summary>
        /// Target SharePoint ListItem to Update.
        /// </summary>
        internal ListItem Item { get; }
        /// <summary>
        /// Resolved by LoadContentTypeId; it selects the content type whose fields are loaded,
        /// decides whether checkout applies, and is written back by EnsureContentTypeIdFieldValue.
        /// </summary>
        private string? ContentTypeId { get; set; }
        /// <summary>
        /// The fields of the item's content type, filled by LoadFieldsAndProperties;
        /// TryGetEditableField searches it by internal name or title.
        /// </summary>
        private FieldCollection Fields { get; set; }
        /// <summary>
        /// Internal names of fields successfully set in the current run;
        /// EnsureContentTypeIdFieldValue checks it for ContentTypeId.
        /// </summary>
        private IList<string> UpdatedFieldNames { get; } = new List<string>();

        /// <summary>
        /// DateTime fields whose names clash with ListItem properties, each mapped to a
        /// server-formatted value; the ClientResult is only filled by the first ExecuteQuery, so
        /// these are applied afterwards in a second round.
        /// </summary>
        private IDictionary<Microsoft.SharePoint.Client.Field, ClientResult<string>> SecondRoundFieldValues { get; } =
            new Dictionary<Microsoft.SharePoint.Client.Field, ClientResult<string>>();

        /// <summary>
        /// Cache of user id to name for the current run, cleared in SetFieldValues and filled by
        /// SetUserField so a later user field can skip REST lookups for ids already resolved.
        /// </summary>
        private IDictionary<int, string> SiteUsers { get; } = new Dictionary<int, string>();

#endregion PrivateProperties

        #region Constructors
        /// <summary>
        /// A blank string leaves the property list empty, so Update returns without server calls;
        /// malformed XML makes XDocument.Parse throw from the constructor.
        /// </summary>
        private ListItemUpdater(string? itemProperties)
        {
            if(! string.IsNullOrWhiteSpace(itemProperties))
            {
                ItemProperties = XDocument.Parse(itemProperties);
            }
        }

        #region public constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="ListItemUpdater"/> class, builds a Client context for the provided webUrl.
        /// </summary>
        /// <param name="webUrl">SharePoint Web Url containing a List with a file to update.</param>
        /// <param name="listId">Id of the SharePoint List containing the target File ListItem.</param>
        /// <param name="itemId">Id of the ListItem to Update.</param>
        /// <param name="itemPropertiesXml">XML containing the Fields to update and their values.</param>
        public ListItemUpdater(string webUrl, Guid listId, int itemId, string itemPropertiesXml) : this(itemPropertiesXml)
        {
            // Logs the target before the context is built, so a failing constructor still leaves
            // the target in the trace.
            DMFUtilities.Trace.WriteInformation($"WebUrl{webUrl} ListId:{listId} ItemId:{itemId} RequestId:{RequestId}");
            // Marks the context as owned so Dispose releases it.
            _disposeClientContextOnDispose = true;
            Context = new miveRenClientContext(webUrl, false);
            // The timeout comes from DMFUtilities.ServerCollection keyed by the same web URL; a
            // URL missing from that collection fails here.
            Context.RequestTimeout = DMFUtilities.ServerCollection.Current[webUrl].timeout;

            // List and Item are unloaded client proxies; nothing reaches the server until a later
            // ExecuteQuery.
            List = Context.Web.Lists.GetById(listId);
            Item = List.GetItemById(itemId);
        }
        #endregion public constructor

        #region internal constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="ListItemUpdater"/> class.
        /// </summary>
        /// <param name="context">Context to use for updates.</param>
        /// <param name="list">The List containing the Item to be updated.</param>
        /// <param name="item">Target ListItem to update.</param>
        /// <param name="itemPropertiesXml">XML containing the Fields to update and their values.</param>
        public ListItemUpdater(ClientContext context, List list, ListItem item, string itemPropertiesXml) : this(itemPropertiesXml)
        {
            // The caller keeps ownership of this context; Dispose leaves it alone.
            DMFUtilities.Trace.WriteInformation($"RequestId:{RequestId} ItemPropertiesXml{itemPropertiesXml}");
            Context = context;
            List = list;
            Item = item;
        }
        #endregion internal constructor
#endregion Constructors

#region Public methods
        /// <summary>
        /// Logs around UpdateInternal and rethrows with throw; so the original stack trace
        /// survives.
        /// </summary>
        public void Update()
        {
            try
            {
                DMFUtilities.Trace.WriteInformation($"Updating List Item. RequestId:{RequestId}");
                // Any exception from the update, including a failed checkout undo path, passes
                // through the catch below.
                UpdateInternal();
            }
            catch (Exception exception)
            {
                DMFUtilities.Trace.WriteError($"Exception occurred during item update RequestId:{RequestId} Exception Message:{exception.Message}");
                throw;
            }
            finally
            {
                DMFUtilities.Trace.WriteInformation($"Updating Item process complete RequestId:{RequestId}");
            }
        }

#endregion Public methods

#region Private methods

        /// <summary>
        /// Runs the steps in a required order: content type id, then field and list loading, then
        /// checkout, then the first commit, the second round and check-in.
        /// </summary>
        private void UpdateInternal()
        {
            // With no editable properties there is nothing to send, so no query is made at all.
            if (! _itemPropertiesCollection.Any())
            {
                DMFUtilities.Trace.WriteInformation(
                    $"No Field values to update RequestId:{RequestId} PropertyUpdates:{ItemProperties}");
                return;
            }

            // Without a content type id the fields cannot be loaded, so the update stops quietly
            // after the warning logged inside.
            if(! LoadContentTypeId())
            {
                return;
            }

            LoadFieldsAndProperties();
            // The result decides both the undo on failure and the check-in on success; it is false
            // whenever checkout handling is off or the item is not a document.
            bool checkInAfterUpdate = CheckoutFileIfRequired();

            try
            {
                // Values are only queued here; Item.Update and ExecuteQuery send them in a single
                // request.
                SetFieldValues();

                DMFUtilities.Trace.WriteInformation($"Executing Item updates RequestId:{RequestId}");
                Item.Update();
                Context.ExecuteQuery();

                // Runs after the first ExecuteQuery because the formatted DateTime values it uses
                // are returned by that query.
                SetSecondRoundFieldValues();
            }
            catch
            {
                // Only a checkout made by this run is undone, leaving the file as it was before
                // the failure.
                if (checkInAfterUpdate)
                {
                    try
                    {
                        File!.UndoCheckOut();
                        Context.ExecuteQuery();
                    }
                    catch (Exception undoException)
                    {
                        // Undo failures are logged rather than thrown so the original exception is
                        // what the caller receives.
                        DMFUtilities.Trace.WriteError($"Could not undo checkout RequestId:{RequestId} Exception Message:{undoException.Message}");
                    }
                }

                throw;
            }

            // Reached only when both rounds succeeded, so the check-in follows the committed
            // values.
            if (checkInAfterUpdate)
            {
                CheckInAfterUpdate();
            }
        }

        /// <summary>
        /// Takes every descendant element named "property" and keeps those whose name and id
        /// attributes pass IsFieldEditable; a missing id becomes an empty string and counts as
        /// editable. For example, name "Title" with no id is kept, while name "ID" is dropped.
        /// </summary>
        private static IList<XElement> GetPropertyValuesForUpdate(XContainer? propertyUpdates)
        {
            IEnumerable<XElement>? extractedPropertyValues = propertyUpdates?.Descendants("property");
            return extractedPropertyValues is null
                ? new List<XElement>()
                : extractedPropertyValues.Where(p => SharePointConstants.IsFieldEditable(p.Attribute("name")?.Value, p.Attribute("id")?.Value ?? string.Empty))
                                         .ToList();
        }

        /// <summary>
        /// Reads the unfiltered XML because IsFieldEditable drops "ContentType" from the filtered
        /// list; returns an empty string when no such property exists.
        /// </summary>
        private string GetContentTypeNameFromItemProperties()
        {
            IEnumerable<XElement>? propertyUpdates = ItemProperties?.Descendants("property");
            return propertyUpdates?.FirstOrDefault(p => SharePointConstants.ContentType.Equals(p.Attribute("name")?.Value))?.Value ?? string.Empty;
        }

        /// <summary>
        /// Tries three sources in turn: a ContentTypeId property, then the id mapped by
        /// GetContentTypeIdFromName from a ContentType property, then the item's current value from
        /// the server. It returns false only when all three are blank.
        /// </summary>
        private bool LoadContentTypeId()
        {
            ContentTypeId = _itemPropertiesCollection.Where(el => el.Attribute("name")?.Value == SharePointConstants.ContentTypeId).FirstOrDefault()?.Value;

            if (!string.IsNullOrWhiteSpace(ContentTypeId))
            {
                return true;
            }

            DMFUtilities.Trace.WriteInformation(
                $"No ContentTypeId specified in item updates. Attempting to retrieve item ContentTypeId. RequestId:{RequestId} PropertyUpdates:{ItemProperties}");

            string contentTypeName = GetContentTypeNameFromItemProperties();
            ContentTypeId = GetContentTypeIdFromName(contentTypeName);
            if (!string.IsNullOrWhiteSpace(ContentTypeId))
            {
                DMFUtilities.Trace.WriteInformation(
                    $"ContentTypeId found from ContentTypeName:{contentTypeName} ContentTypeId:{ContentTypeId} RequestId:{RequestId}");
                return true;
            }

            // Costs an extra round trip, so it is only used when the XML supplied neither an id
            // nor a usable name.
            Context.Load(Item, i => i["ContentTypeId"]);
            Context.ExecuteQuery();
            ContentTypeId = Item.FieldValues[SharePointConstants.ContentTypeId]?.ToString();

            if (!string.IsNullOrWhiteSpace(ContentTypeId))
            {
                return true;
            }

            DMFUtilities.Trace.WriteWarning(
                $"Invalid ContentTypeId! Cannot update item properties. RequestId:{RequestId} PropertyUpdates:{ItemProperties}");
            return false;
        }

        /// <summary>
        /// Batches every load the update needs into one ExecuteQuery: the list id and web URL used
        /// by REST and taxonomy calls, the content type fields with the expressions from
        /// GetUpdateItemFieldsExpressions, and the item's permissions and id.
        /// </summary>
        private void LoadFieldsAndProperties()
        {
            DMFUtilities.Trace.WriteInformation(
                $"Loading required Fields for ContentTypeId:{ContentTypeId} and List information for RequestId:{RequestId}");
            Fields = List.ContentTypes.GetById(ContentTypeId).Fields;
            Context.Load(List, l => l.Id);
            Context.Load(Context.Web, w => w.Url);
            Context.Load(Fields, GetUpdateItemFieldsExpressions());
            Context.Load(Item, i => i.EffectiveBasePermissions, i => i.Id);
            Context.ExecuteQuery();
        }

        private bool CheckoutFileIfRequired()
        {
            // Cleared first so a File from an earlier run is never undone or checked in by
            // mistake.
            File = null;

            if (!HandleCheckoutCheckin)
            {
                DMFUtilities.Trace.WriteInformation(
                    $"Skipping ListItemUpdate checkout for ListItem.File ContentTypeId:{ContentTypeId} RequestId:{RequestId}");
                return false;
            }

            // Document content type ids, and ids derived from them, start with 0x0101; a folder id
            // such as 0x0120 skips checkout.
            if (!ContentTypeId.StartsWith("0x0101"))
            {
                DMFUtilities.Trace.WriteInformation(
                    $"ListItem is not of type File, checkout not required ContentTypeId:{ContentTypeId} RequestId:{RequestId} ");
                return false;
            }

            DMFUtilities.Trace.WriteInformation(
                $"Attempting to Checkout ListItem.File ContentTypeId:{ContentTypeId} RequestId:{RequestId}");
            File = Item.File;
            // Only queued here; the name and server-relative URL are later needed by
            // CheckInAfterUpdate to detect and follow a rename.
            Context.Load(File, f => f.ServerRelativeUrl, f => f.Name);
            return TryCheckOutFile();
        }

        private bool TryCheckOutFile()
        {
            // LiteServerUtils decides the outcome; the returned flag is kept as
            // checkInAfterUpdate.
            return LiteServerUtils.TryCheckOutFile(Context, List, File, RequestId);
        }

        /// <summary>
        /// Sends a separate Item.Update and ExecuteQuery after the first commit, passing each
        /// deferred field through ValidateSetValue with the ClientResult's Value. Results created
        /// locally for blank dates were never executed, so they keep their default Value.
        /// </summary>
        private void SetSecondRoundFieldValues()
        {
            if (!SecondRoundFieldValues.Any())
            {
                return;
            }

            DMFUtilities.Trace.WriteInformation(
                $"Setting Second Round Field values RequestId:{RequestId}");

            foreach (var fieldFormattedValue in SecondRoundFieldValues)
            {
                Microsoft.SharePoint.Client.Field field = fieldFormattedValue.Key;
                string formattedValue = fieldFormattedValue.Value.Value;
                ValidateSetValue(field, formattedValue);
            }
            Item.Update();
            Context.ExecuteQuery();
        }

        private void SetFieldValues()
        {
            // Per-run state is reset so that repeated Update calls on one instance do not mix
            // fields, deferred values or cached users.
            UpdatedFieldNames.Clear();
            SecondRoundFieldValues.Clear();
            SiteUsers.Clear();

            if (! _itemPropertiesCollection.Any())
            {
                return;
            }
            foreach (XElement xElement in _itemPropertiesCollection)
            {
                // A property whose field cannot be found or set is logged and skipped, so one bad
                // value does not stop the rest; only successes are recorded.
                if (TryGetEditableField(xElement, out var field) && TrySetFieldValue(field, xElement))
                {
                    UpdatedFieldNames.Add(field.InternalName);
                }
            }

            // Runs after the loop because it needs to know whether ContentTypeId was among the
            // fields just set.
            EnsureContentTypeIdFieldValue();
        }

        /// <summary>
        /// Skips properties marked IsShared, then matches the name attribute to a loaded field and
        /// rechecks editability with the server's field id. Any exception yields false with a null
        /// field.
        /// </summary>
        private bool TryGetEditableField(XElement prop, out Microsoft.SharePoint.Client.Field field)
        {
            try
            {
                field = null;

                // Convert.ToBoolean treats a missing attribute as false; text other than true or
                // false throws and ends in the catch below.
                if (Convert.ToBoolean(prop.Attributes("IsShared").FirstOrDefault()?.Value))
                {
                    DMFUtilities.Trace.WriteInformation(
                        $"Field property is a Shared property, ignoring Field value RequestId:{RequestId} Prop:{prop}");
                    return false;
                }

                string fieldName = prop.Attributes("name").FirstOrDefault()?.Value;
                if (fieldName == null)
                {
                    DMFUtilities.Trace.WriteWarning(
                        $"Field property 'name' attribute returned a null or empty value, cannot update specific Field value. RequestId:{RequestId} Prop:{prop}");
                    return false;
                }

                //Check InternalName & Title to handle cases like ContentType vs. "Content Type" etc.
                field = Fields.FirstOrDefault(f => f.InternalName == fieldName || f.Title == fieldName);
                if (field == null)
                {
                    DMFUtilities.Trace.WriteInformation(
                        $"Could not find Field with InternalName or Title \"{fieldName}\". RequestId:{RequestId} Prop:{prop}");
                    return false;
                }

                // Rechecked with the field id from the server because the XML id attribute may
                // have been absent when the list was filtered.
                if (SharePointConstants.IsFieldEditable(fieldName, field.Id.ToString()))
                {
                    return true;
                }

                DMFUtilities.Trace.WriteInformation($"Field \"{fieldName}\" is not an Editable Field. RequestId:{RequestId}");
                return false;
            }
            catch (Exception exception)
            {
                DMFUtilities.Trace.WriteError(exception);
                field = null;
                return false;
            }
        }

        /// <summary>
        /// Includes the schema in the log only when SchemaXml was loaded, avoiding a
        /// not-initialized exception; any setter exception becomes false so the field is not
        /// counted as updated.
        /// </summary>
        private bool TrySetFieldValue(Microsoft.SharePoint.Client.Field field, XElement property)
        {
            try
            {
                DMFUtilities.Trace.WriteInformation(string.Join(" ", $"Setting field value for field '{field.InternalName}' to value '{property.Value}' RequestId:{RequestId}",
                    field.IsPropertyAvailable("SchemaXml") ? "FieldSchema:" + field.SchemaXml : string.Empty));

                return SetFieldValue(field, property);
            }
            catch (Exception exception)
            {
                DMFUtilities.Trace.WriteError($"Exception attempting to set Field value for field. RequestId:{RequestId} Property{property} Exception Message:{exception.Message}");
            }

            return false;
        }

        /// <summary>
        /// File name fields are checked first, since they always write FileLeafRef whatever their
        /// stated type.
        /// </summary>
        private bool SetFieldValue(Microsoft.SharePoint.Client.Field field, XElement property)
        {
            if (SharePointConstants.IsFileNameField(field.InternalName))
            {
                return SetFilenameField(property);
            }

            return SetFieldValueForType(field, property);
        }

        /// <summary>
        /// A blank name returns false and leaves the file name unchanged.
        /// </summary>
        private bool SetFilenameField(XElement property)
        {
            var fileName = property.Value;

            if (string.IsNullOrWhiteSpace(fileName))
            {
                return false;
            }

            DMFUtilities.Trace.WriteInformation($"Setting FileLeafRef to \"{fileName}\" RequestId:{RequestId}");
            // CheckInAfterUpdate reads this value back to detect a rename.
            Item[SharePointConstants.FileLeafRef] = fileName;
            return true;
        }

        /// <summary>
        /// Chooses a setter by the field's type; any type not listed, such as Text, is written as a
        /// raw string by SetDefaultField.
        /// </summary>
        private bool SetFieldValueForType(Microsoft.SharePoint.Client.Field field, XElement property)
        {
            if (!TryGetFieldType(field, property, out var fieldTypeAsString))
            {
                DMFUtilities.Trace.WriteInformation(
                    $"Field property 'type' attribute returned a null or empty value, cannot update specific Field value. RequestId: {RequestId}. FieldName:{field.InternalName}. Prop:{property}");
                return false;
            }

            switch (fieldTypeAsString)
            {
                case "DateTime":
                    return SetDateTimeField(field, property);
                case "Currency":
                    return SetCurrencyField(field, property);
                case "Number":
                    return SetNumberField(field, property);
                case "TaxonomyFieldTypeMulti":
                case "TaxonomyFieldType":
                    return SetTaxonomyField(field, property);
                case "User":
                case "UserMulti":
                    return SetUserField(field, property);
                default:
                    return SetDefaultField(field, property);
            }
        }

        /// <summary>
        /// The loaded field's TypeAsString is used whenever the field is present; the XML type
        /// attribute is only consulted when there is no field, and a blank attribute yields false.
        /// </summary>
        private static bool TryGetFieldType(Microsoft.SharePoint.Client.Field field, XElement prop, out string fieldType)
        {
            fieldType = string.Empty;

            if (field != null)
            {
                fieldType = field.TypeAsString;
                return true;
            }

            var fieldTypeAttribute = prop.Attributes("type").FirstOrDefault()?.Value;
            if (fieldTypeAttribute != null)
            {
                fieldType = fieldTypeAttribute;
                return !string.IsNullOrWhiteSpace(fieldTypeAttribute);
            }

            return false;
        }

        /// <summary>
        /// Field.ValidateSetValue only queues the value on the item; it takes effect with the next
        /// Item.Update and ExecuteQuery. Always returns true.
        /// </summary>
        private bool ValidateSetValue(Microsoft.SharePoint.Client.Field field, string value)
        {
            DMFUtilities.Trace.WriteInformation($"Setting Field using ValidateSetValue \"{field.InternalName}\" to Value:{value} RequestId:{RequestId}");
            field.ValidateSetValue(Item, value);
            return true;
        }

        /// <summary>
        /// Uses reflection, case-sensitive, on ListItem's public properties; an internal name such
        /// as "DisplayName" matches ListItem.DisplayName. Such names are written through
        /// ValidateSetValue rather than the item indexer.
        /// </summary>
        private static bool IsConflictingFieldName(string fieldName)
        {
            return typeof(ListItem).GetProperty(fieldName) != (PropertyInfo)null;
        }

        private bool SetDefaultField(Microsoft.SharePoint.Client.Field field, XElement property)
        {
            if (IsConflictingFieldName(field.InternalName))
            {
                return ValidateSetValue(field, property.Value);
            }

            // The XML text is passed as is; the server converts it for the field type.
            Item[field.InternalName] = property.Value;
            return true;
        }

        /// <summary>
        /// A blank value clears the field, or for a clashing name defers an empty result. Text that
        /// is not ISO 8601 is handed to ValidateSetValue unchanged. A parsed date goes straight
        /// into the item, or for a clashing name is formatted on the server and deferred to the
        /// second round.
        /// </summary>
        private bool SetDateTimeField(Microsoft.SharePoint.Client.Field field, XElement property)
        {
            string value = property.Value;
            string fieldName = field.InternalName;
            bool conflictingFieldName = IsConflictingFieldName(fieldName);
            if (string.IsNullOrWhiteSpace(value))
            {
                if (conflictingFieldName)
                {
                    // An unexecuted ClientResult; its Value stays at the default when
                    // SetSecondRoundFieldValues reads it.
                    SecondRoundFieldValues.Add(field, new ClientResult<string>());
                    return true;
                }

                Item[field.InternalName] = null;
                return true;
            }

            if (!DateTimeUtility.TryParseISO8601String(value, out DateTime dateTime))
            {
                DMFUtilities.Trace.WriteWarning(
                    $"Could not parse DateTime value for field \"{fieldName}\". Attempting to use ValidateSetValue for Value:{value} RequestId:{RequestId}");
                // Returns true even though parsing failed, so the field still counts as updated.
                ValidateSetValue(field, value);
                return true;
            }

            if (!conflictingFieldName)
            {
                Item[field.InternalName] = dateTime;
                return true;
            }

            DMFUtilities.Trace.WriteInformation(
                $"Property Name Conflict detected for Field \"{fieldName}\". Adding to SecondRoundFieldValues RequestId:{RequestId}");
            // The formatting request is only queued; its result fills on the first ExecuteQuery in
            // UpdateInternal.
            var formattedValue = Utility.FormatDateTime(Context, Context.Web, dateTime, DateTimeFormat.DateTime);
            // Dictionary.Add throws if the same field appears twice in the XML; TrySetFieldValue
            // catches that and reports the field as not set.
            SecondRoundFieldValues.Add(field, formattedValue);
            return true;
        }

        private bool SetCurrencyField(Microsoft.SharePoint.Client.Field field, XElement property)
        {
            // Currency values use the currency separator attributes; otherwise they follow the
            // same path as numbers.
            return SetNumberField(field, property, "CurrencyGroupSeparator", "CurrencyDecimalSeparator");
        }

        private bool SetNumberField(Microsoft.SharePoint.Client.Field field, XElement property)
        {
            return SetNumberField(field, property, "NumberGroupSeparator", "NumberDecimalSeparator");
        }

        /// <summary>
        /// Normalises the text only when both separator attributes exist: the group separator is
        /// removed first, then the decimal separator becomes a dot. For example, "1.234,5" with
        /// group "." and decimal "," becomes "1234,5" and then "1234.5".
        /// </summary>
        private bool SetNumberField(Microsoft.SharePoint.Client.Field field, XElement property,
            string groupSeparatorName, string decimalSeparatorName)
        {
            string value = property.Value;
            XAttribute percentageProperty;
            XAttribute decimalSep;
            XAttribute groupSep = property.Attribute(groupSeparatorName);
            if (groupSep != null)
            {
                decimalSep = property.Attribute(decimalSeparatorName);
                if (decimalSep != null)
                {
                    value = value.Replace(groupSep.Value, "").Replace(decimalSep.Value, ".");
                }
            }

            // For non-clashing names the normalised string goes straight into the item and the
            // percentage attribute is ignored.
            if (!IsConflictingFieldName(field.InternalName))
            {
                Item[field.InternalName] = value;
                return true;
            }

            percentageProperty = property.Attribute("percentage");
            // Percentages are scaled only when percentage="true" and the text parses in the
            // invariant culture; "0.25" becomes "25".
            if (percentageProperty != null && bool.TryParse(percentageProperty.Value, out bool isPercentage)
                && isPercentage && double.TryParse(value, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out double valueNumber))
            {
                value = (valueNumber * 100 /* percent multiplier */).ToString(CultureInfo.InvariantCulture);
            }

            return ValidateSetValue(field, value);
        }

        /// <summary>
        /// A blank value clears the field. Otherwise the text is parsed by
        /// FieldTaxonomyValue.CreateFromFieldValues. Entries with an id are used as their
        /// TermValue, and those without are ensured by label in the term store. Everything
        /// collected is joined with ";" for ValidateSetValue.
        /// </summary>
        private bool SetTaxonomyField(Microsoft.SharePoint.Client.Field field, XElement property)
        {
            string value = property.Value;
            if (string.IsNullOrWhiteSpace(value))
            {
                return ValidateSetValue(field, "");
            }

            var taxonomyFieldValueCollection = FieldTaxonomyValue.CreateFromFieldValues(value);
            // An empty parse result means nothing usable was sent, so the field is reported as not
            // set.
            if (!taxonomyFieldValueCollection.Any())
            {
                DMFUtilities.Trace.WriteWarning(
                    $"FieldName:{field.InternalName} Value:{value} RequestId:{RequestId} CreateFromFieldValues conversion issue detected!");
                return false;
            }

            var values = new List<string>();
            foreach (var tv in taxonomyFieldValueCollection)
            {
                // Each entry is isolated so one failing term lookup or creation only drops that
                // entry.
                try
                {
                    if (tv.HasId)
                    {
                        values.Add(tv.TermValue);
                        continue;
                    }

                    //Check that term exists - if not we have to ensure it
                    DMFUtilities.Trace.WriteInformation($"Keyword termId is null or empty. Ensuring Taxonomy Keyword. RequestId:{RequestId}");
                    // The field id is used to look up the field's term set and store over REST.
                    if (!TryEnsureTermFromLabel(tv.DisplayName, field.Id, out var term))
                    {
                        DMFUtilities.Trace.WriteInformation(
                            $"Could not ensure Term for Label:{tv.DisplayName} RequestId:{RequestId}");
                        continue;
                    }

                    // The display name from the term store is used, joined with the ensured
                    // term's id, in the "Label|Guid;" form.
                    values.Add(term.Name + "|" + term.Id + ";");
                }
                catch (Exception exception)
                {
                    DMFUtilities.Trace.WriteWarning(exception.ToString());
                }
            }

            // Returns false when every entry was dropped, so the field keeps its old value.
            if (!values.Any())
            {
                DMFUtilities.Trace.WriteWarning(
                    $"FieldName:{field.InternalName} Value:{value} RequestId:{RequestId} TryEnsureTermFromLabel conversion issue detected!");
                return false;
            }

            value = string.Join(";", values);
            return ValidateSetValue(field, value);
        }

        /// <summary>
        /// For non-clashing names the raw text goes into the item. For clashing names, ids are
        /// parsed from the lookup text, resolved to names through the cache and the site user list,
        /// and sent as a JSON array. For example, "12;#Ann;#15;#Bo" gives ids 12 and 15 and a value
        /// of the form [{"Key":"name12"},{"Key":"name15"}].
        /// </summary>
        private bool SetUserField(Microsoft.SharePoint.Client.Field field, XElement property)
        {
            string value = property.Value;
            if (!IsConflictingFieldName(field.InternalName))
            {
                Item[field.InternalName] = value;
                return true;
            }

            if (string.IsNullOrWhiteSpace(value))
            {
                return ValidateSetValue(field, "");
            }

            DMFUtilities.Trace.WriteInformation(
                $"Retrieving User IDs from Value:{value} for Field:{field.InternalName} RequestId:{RequestId}");
            var userOrGroupIds = GetUserOrGroupIdsFromProperty(value);
            var (userNameCollection, userIdCollection) = GetUserIdsToRetrieve(userOrGroupIds);

            DMFUtilities.Trace.WriteInformation($"Retrieving UserNames for IDs {string.Join(",", userIdCollection)} for Field:{field.InternalName} RequestId:{RequestId}");
            var userCollection = GetUsersFromSiteUserInfoList(userIdCollection);
            // Valid fetched names are added both to this field's result and to the SiteUsers
            // cache, so later user fields in the same run reuse them.
            AddMissingDictionaryEntries(userCollection, UserIdAndNameValidate, new[] { userNameCollection, SiteUsers });
            // No resolved names means no field value can be built, so the field is reported as not
            // set.
            if (!userNameCollection.Any())
            {
                DMFUtilities.Trace.WriteWarning(
                    $"No values were returned cannot set User Field \"{field.InternalName}\" Value:{value} RequestId:{RequestId}");
                return false;
            }

            value = "[" + string.Join(",", userNameCollection.Values.Select(n => $"{{\"Key\":\"{n}\"}}")) + "]";
            return ValidateSetValue(field, value);
        }

        /// <summary>
        /// A pair is usable only with a positive id and a non-blank name.
        /// </summary>
        private static bool UserIdAndNameValidate(int id, string name)
        {
            return id > 0 && !string.IsNullOrWhiteSpace(name);
        }

        /// <summary>
        /// Splits the ids into names already cached and ids still to fetch: a cache miss is
        /// fetched, a valid cached entry is reused, and an invalid cached entry is refetched only
        /// for a positive id. A duplicate id that is already cached makes Add throw, which
        /// TrySetFieldValue catches.
        /// </summary>
        private (IDictionary<int,string>,IList<int>) GetUserIdsToRetrieve(IEnumerable<int> userIds)
        {
            var userNameCollection = new Dictionary<int, string>();
            var userIdCollection = new List<int>();

            foreach (var userId in userIds)
            {
                if (!SiteUsers.ContainsKey(userId))
                {
                    userIdCollection.Add(userId);
                    continue;
                }

                var userName = SiteUsers[userId];
                if (UserIdAndNameValidate(userId, userName))
                {
                    userNameCollection.Add(userId, SiteUsers[userId]);
                    continue;
                }

                if (userId > 0)
                {
                    userIdCollection.Add(userId);
                }
            }

            return (userNameCollection, userIdCollection);
        }

        /// <summary>
        /// Copies every entry that passes validateFunc into each target dictionary, skipping keys
        /// the target already holds, so existing values are never overwritten.
        /// </summary>
        private static void AddMissingDictionaryEntries<T, TU>(IDictionary<T, TU> fromDictionary,
            Func<T, TU, bool> validateFunc, IList<IDictionary<T, TU>> addToDictionaries)
        {
            foreach (var fromDictEntry in fromDictionary)
            {
                if (!validateFunc(fromDictEntry.Key, fromDictEntry.Value))
                {
                    continue;
                }
                foreach (var toDictionary in addToDictionaries)
                {
                    if (!toDictionary.ContainsKey(fromDictEntry.Key))
                    {
                        toDictionary.Add(fromDictEntry.Key, fromDictEntry.Value);
                    }
                }
            }
        }

        /// <summary>
        /// Splits on ";#" and drops empty parts. With an even count it reads every second token,
        /// the ids of id and name pairs; with an odd count it inspects every token. For example,
        /// "7;#Ann;#9;#Bo" gives 7 and 9, and "7;#9;#11" gives 7, 9 and 11.
        /// </summary>
        private IEnumerable<int> GetUserOrGroupIdsFromProperty(string value)
        {
            string[] values = value.Split(new[] { ";#" }, StringSplitOptions.RemoveEmptyEntries);
            int increment = 2;
            if (values.Length % 2 != 0)
            {
                DMFUtilities.Trace.WriteWarning($"Unexpected FieldValue:{value} RequestId:{RequestId}");
                increment = 1;
            }

            IList<int> userIds = new List<int>();

            // this could be a Person or Group lookup
            for (int i = 0; i < values.Length; i += increment)
            {
                // The digit check rejects signs and spaces; int.TryParse then rejects numbers too
                // large for an int.
                if (values[i].All(c => "0123456789".Contains(c))
                    && int.TryParse(values[i], NumberStyles.Integer, CultureInfo.InvariantCulture,
                        out int userId))
                {
                    userIds.Add(userId);
                }
            }

            return userIds;
        }
        
        /// <summary>
        /// Returns an empty dictionary without any request when no ids are given; otherwise it
        /// queries every batch in parallel and keeps only the rows that match the requested ids.
        /// </summary>
        private IDictionary<int, string> GetUsersFromSiteUserInfoList(ICollection<int> ids)
        {
            if (!ids.Any())
            {
                //Ensure a valid collection is returned
                return new Dictionary<int, string>();
            }

            var webUrl = Context.Web.Url.TrimEnd('/');
            var batches = CreateRestRequestBatches(ids);
            // A ConcurrentBag is used because the parallel batch bodies add to it at the same
            // time.
            var items = new ConcurrentBag<RallaVik.DMF.ServiceTypes.Rest.ListItem>();
            // An exception in any batch surfaces from Parallel.ForEach as an AggregateException,
            // which TrySetFieldValue catches.
            Parallel.ForEach(batches, requestUrl =>
            {
                var results = RequestHelper.GetJsonRequestData<ListItems>(requestUrl, webUrl, true, RequestId);
                foreach (var item in results.results)
                {
                    items.Add(item);
                }
            });
            
            return GetUserNamesFromResults(ids, items);
        }

        /// <summary>
        /// Groups "Id eq N" clauses joined by " or " into filters, starting a new filter once 40
        /// clauses are held or the estimated length reaches 2048. The estimate counts the
        /// query-string prefix and the filter only. For example, 45 ids give one filter of 40
        /// clauses and one of 5.
        /// </summary>
        private IEnumerable<string> CreateRestRequestBatches(IEnumerable<int> ids)
        {
            var webUrl = Context.Web.Url.TrimEnd('/');
            int baseUrlLength = "?$select=Id,Name&$orderBy=Id&$top=&40&$filter=".Length;
            IList<string> results = new List<string>();
            var filterSegments = new List<string>();
            foreach (var id in ids)
            {
                var filterSegment = $"Id eq {id}";
                var newFilter = string.Join(" or ", filterSegments);
                var totalUrlLength = baseUrlLength + newFilter.Length + 1 + filterSegment.Length;
                // The check runs before the new clause is added, so the clause that triggers a
                // flush becomes the first of the next filter.
                if (filterSegments.Count >= 40 || totalUrlLength >= 2048)
                {
                    results.Add(newFilter);
                    filterSegments = new List<string>();
                }

                filterSegments.Add(filterSegment);
            }

            // Flushes the last, partly filled group.
            if (filterSegments.Any())
            {
                results.Add(string.Join(" or ", filterSegments));
            }

            // $top=40 matches the 40-clause limit, so one page returns every row a batch can
            // match.
            return results.Select(f => $"{webUrl}/_api/web/SiteUserInfoList/Items?$select=Id,Name&$orderBy=Id&$top=40&$filter={f}");
        }

        /// <summary>
        /// Keeps only requested, positive ids with a non-blank Name; when the same id appears
        /// twice, the first name wins.
        /// </summary>
        private static IDictionary<int, string> GetUserNamesFromResults(ICollection<int> requestedUserIds, IEnumerable<RallaVik.DMF.ServiceTypes.Rest.ListItem> items)
        {
            var dict = new Dictionary<int, string>();
            foreach (var item in items)
            {
                var id = item.Id;
                if (id <= 0 || !requestedUserIds.Contains(id)
                            || !item.TryGetStringPropertyValue("Name", out var name)
                            || string.IsNullOrWhiteSpace(name)
                            || dict.ContainsKey(id))
                {
                    continue;
                }

                dict.Add(id, name);
            }

            return dict;
        }
        
        /// <summary>
        /// Reads the field's TermSetId, SspId and IsKeyword over REST, checks them with
        /// IsValidNewTermCreationInfo, then finds or creates the term through this context. The web
        /// URL and list id used here come from LoadFieldsAndProperties. Any exception yields false
        /// with a null term.
        /// </summary>
        private bool TryEnsureTermFromLabel(string label, Guid fieldId, out Term term)
        {
            try
            {
                // Read before the label check, so both values must already be loaded even for an
                // empty label.
                string webUrl = Context.Web.Url;
                Guid listId = List.Id;
                term = null;
                if (string.IsNullOrEmpty(label))
                {
                    return false;
                }

                webUrl = webUrl?.TrimEnd('/');
                DMFUtilities.Trace.WriteInformation(
                    $"Ensuring Taxonomy Label:{label} WebUrl:{webUrl} ListId:{listId}  FieldId:{fieldId}. RequestId:{RequestId}");
                var taxonomyFieldResult = RequestHelper.GetJsonRequestData<TaxonomyField>(
                    $"{webUrl}/_api/web/lists(guid'{listId}')/Fields('{fieldId}')?$select=AnchorId,IsKeyword,TermSetId,SspId",
                    webUrl, false, RequestId);

                var termSetId = taxonomyFieldResult.TermSetId;
                var sspId = taxonomyFieldResult.SspId;
                var isKeyword = taxonomyFieldResult.IsKeyword;
                if (!IsValidNewTermCreationInfo(label, webUrl, termSetId, sspId, isKeyword))
                {
                    DMFUtilities.Trace.WriteWarning($"Invalid TaxonomyField response. RequestId:{RequestId}");
                    return false;
                }

                term = EnsureTaxonomyTerm(Context, label, termSetId, sspId, isKeyword);
                return term?.Id != Guid.Empty;
            }
            catch (Exception exception)
            {
                term = null;
                DMFUtilities.Trace.WriteError($"Exception during RequestId:{RequestId} Exception:{exception}");
                return false;
            }
        }

        #region Internal Methods

        /// <summary>
        /// Ensures a Taxonomy Keyword or MMS term with the provided label. Only uses TermSetId, SspId, WebUrl and IsKeyword for this operation. IsKeyword determines whether the MMS or Keyword Term sets are used, isKeyword should be false in most cases.
        /// </summary>
        /// <param name="label">Term to ensure.</param>
        /// <param name="webUrl">URL of the Site containing the List referenced by the Taxonomy Field.</param>
        /// <param name="termSetId">Id of the Term Set Containing the desired Term.</param>
        /// <param name="sspId">Id of the Term Store containing the Term Set.</param>
        /// <param name="isKeyword">Flag indicating whether a Keyword must be used in preference to a MMS Term.</param>
        /// <returns>The Taxonomy Term Id for the Term of found or created (if not found).</returns>
        internal static Guid EnsureTaxonomyTerm(string label, string webUrl, Guid termSetId, Guid sspId, bool isKeyword)
        {
            try
            {
                // Validates before opening a connection; invalid input or any exception returns
                // Guid.Empty instead of throwing.
                if (!IsValidNewTermCreationInfo(label, webUrl, termSetId, sspId, isKeyword))
                {
                    DMFUtilities.Trace.WriteWarning(
                        $"Cannot Ensure Term with provided Info label:{label} webUrl:{webUrl} termSetId:{termSetId} sspId:{sspId} isKeyword:{isKeyword}");
                    return Guid.Empty;
                }

                // The context is created for the given web URL and disposed when this method
                // returns.
                using var context = new miveRenClientContext(webUrl, false);
                return EnsureTaxonomyTerm(context, label, termSetId, sspId, isKeyword)?.Id ?? Guid.Empty;
            }
            catch (Exception exception)
            {
                DMFUtilities.Trace.WriteError(exception);
                return Guid.Empty;
            }
        }

        #endregion Internal Methods

        #region Standard Helpers

        #region Taxonomy Helpers
        /// <summary>
        /// Keyword fields use the default enterprise keywords term set; all other fields use the
        /// given term set in the given store.
        /// </summary>
        private static Term EnsureTaxonomyTerm(ClientRuntimeContext context, string label, Guid termSetId, Guid sspId, bool isKeyword)
        {
            return isKeyword
                ? EnsureEnterpriseKeywordTerm(context, label)
                : EnsureTaxonomyTerm(context, sspId, termSetId, label);
        
        }
        /// <summary>
        /// Looks up the label with an exact, lowercased match, asking for one result and trimming
        /// unavailable terms. When nothing matches, it creates the term with the original label,
        /// the en-US LCID and a new Guid, then loads it. A created term therefore costs two round
        /// trips.
        /// </summary>
        private static Term EnsureTaxonomyTerm(ClientRuntimeContext ctx, Guid termStoreId, Guid termSetId, string termLabel)
        {
            var termStore = TaxonomySession.GetTaxonomySession(ctx)
                                           .TermStores
                                           .GetById(termStoreId);

            var termSet = termStore.GetTermSet(termSetId);

            //Use GetTerms instead of GetByName, which doesn't exist in the CSOM API
            //^ Note, SPO API is a superset.
            var labelMatch = new LabelMatchInformation(ctx)
            {
                TermLabel = termLabel.ToLowerInvariant(),
                DefaultLabelOnly = false,
                StringMatchOption = StringMatchOption.ExactMatch,
                ResultCollectionSize = 1,
                TrimUnavailable = true
            };
            var terms = termSet.GetTerms(labelMatch);

            ctx.Load(terms);
            ctx.ExecuteQuery();

            var term = terms.FirstOrDefault();

            //Create term in event of no match
            if (term != null)
            {
                return term;
            }

            //_Always_ create with the en-US culture to prevent corrupting caches
            //with localised labelled terms inadvertently.
            term = termSet.CreateTerm(termLabel, CultureInfo.GetCultureInfo("en-US").LCID, Guid.NewGuid());
            
            ctx.Load(term);
            ctx.ExecuteQuery();

            return term;
        }

        /// <summary>
        /// Works like the term set version but against the KeywordsTermSet of the default keywords
        /// term store, asking for up to 20 matches and taking the first.
        /// </summary>
        private static Term EnsureEnterpriseKeywordTerm(ClientRuntimeContext ctx, string label)
        {
            //Get the default term store for enterprise keywords:
            var defaultKeywordSet = TaxonomySession.GetTaxonomySession(ctx)
                                                   .GetDefaultKeywordsTermStore();

            var labelMatch = new LabelMatchInformation(ctx)
            {
                TermLabel = label.ToLowerInvariant(),
                DefaultLabelOnly = false,
                StringMatchOption = StringMatchOption.ExactMatch,
                ResultCollectionSize = 20,
                TrimUnavailable = true
            };
            var terms = defaultKeywordSet.KeywordsTermSet.GetTerms(labelMatch);

            ctx.Load(terms);
            ctx.ExecuteQuery();

            var term = terms.FirstOrDefault();

            //Create term in event of no match
            if (term != null)
            {
                return term;
            }

            //_Always_ create with the en-US culture to prevent corrupting caches
            //with localised labelled terms inadvertently.
            term = defaultKeywordSet.KeywordsTermSet.CreateTerm(label, CultureInfo.GetCultureInfo("en-US").LCID,
                Guid.NewGuid());
            ctx.Load(term);
            ctx.ExecuteQuery();

            return term;
        }
        /// <summary>
        /// A label and a web URL are always required; the term set and store ids are needed only
        /// when the field is not a keyword field. For example, isKeyword true with an empty
        /// termSetId is still valid.
        /// </summary>
        private static bool IsValidNewTermCreationInfo(string label, string webUrl, Guid termSetId, Guid sspId, bool isKeyword)
        {
            if (string.IsNullOrEmpty(label))
            {
                return false;
            }

            if (string.IsNullOrEmpty(webUrl))
            {
                return false;
            }

            if ((termSetId == Guid.Empty || sspId == Guid.Empty) && !isKeyword)
            {
                return false;
            }

            return true;
        }
        #endregion Taxonomy Helpers

        /// <summary>
        /// When no ContentTypeId field was set from the XML, this writes the id chosen by
        /// LoadContentTypeId, such as one derived from a ContentType name. The comparison is
        /// ordinal.
        /// </summary>
        private void EnsureContentTypeIdFieldValue()
        {
            if (UpdatedFieldNames.Any(
                    // ReSharper disable once StringLiteralTypo
                    f => f.Equals("ContentTypeId", StringComparison.Ordinal)))
            {
                return;
            }

            Item["ContentTypeId"] = ContentTypeId;
        }
        
        /// <summary>
        /// If FileLeafRef was set and differs from the loaded file name, the file reference is
        /// rebuilt from the parent folder path and the new name. For example,
        /// "/sites/a/Docs/old.docx" renamed to "new.docx" becomes "/sites/a/Docs/new.docx". The
        /// check-in then runs against the renamed file.
        /// </summary>
        private void CheckInAfterUpdate()
        {
            if (Item.FieldValues.ContainsKey(SharePointConstants.FileLeafRef))
            {
                var fileNameValue = Convert.ToString(Item[SharePointConstants.FileLeafRef]);
                if (fileNameValue != null && fileNameValue != File.Name)
                {
                    var newUrl = File.ServerRelativeUrl.Substring(0, File.ServerRelativeUrl.LastIndexOf("/", StringComparison.OrdinalIgnoreCase)) + "/" + fileNameValue;
                    // The Office 365 branch uses the path-based API with
                    // ResourcePath.FromDecodedUrl; other servers use the URL-based call.
                    File = ServiceUtils.Is365Server(Context.Url)
                               ? Context.Web.GetFileByServerRelativePath(ResourcePath.FromDecodedUrl(newUrl))
                               : Context.Web.GetFileByServerRelativeUrl(newUrl);
                    
                    // Only queued; it is executed with the check-in by the ExecuteQuery below.
                    Context.Load(File, f => f.CheckOutType, f => f.ServerRelativeUrl);
                }
            }

            // OverwriteCheckIn with an empty comment; the request is sent by the following
            // ExecuteQuery.
            LiteServerUtils.CheckInFile(Context, List, Item, File, CheckinType.OverwriteCheckIn, string.Empty, RequestId);
            Context.ExecuteQuery();
        }

#endregion Private methods

        #region IDisposable Implementation
        /// <inheritdoc />
        public void Dispose()
        {
            // Repeated calls do nothing after the first.
            if (_disposed)
            {
                return;
            }

            _disposed = true;
            if (_disposeClientContextOnDispose)
            {
                // Only a context this instance created is disposed; one passed in by a caller
                // stays open for the caller.
                Context?.Dispose();
            }
        }
        #endregion IDisposable Implementation

#endregion Standard Helpers

    }
#nullable restore
}
