/*
 * Creates an email content type and its site columns on a SharePoint site collection's root web,
 * relays remote commands to callbacks, and refreshes cached taxonomy term sets.
 * AddEmailContentType batches CSOM lookups for eighteen columns and the content type by ID and
 * runs them in one round trip. Only when the content type is absent does it queue the missing
 * columns, the content type and its field links for a second round trip. It returns an empty
 * string on success or the exception message on failure. CacheLiteTermSets reads a list's taxonomy
 * field settings through REST, caches that response under its URL, and then replaces every
 * referenced term set in LocalServiceCache.Default with a freshly fetched copy.
 */
namespace RallaVik.DMF.LocalService.Service
{
    using Hangfire;

    using log4net;

    using RallaVik.DMF.Cache;
    using RallaVik.DMF.LocalService.Utilities;
    using RallaVik.DMF.Outlook.Rules;
    using RallaVik.DMF.ServiceTypes.ServiceContracts;
    using RallaVik.DMF.SharePointArtifacts;
    using RallaVik.DMF.Utilities;
    using RallaVik.DMF.WPFExtensions.Commands;
    using RallaVik.SharePoint.Types;
    using RallaVik.SharePoint.WebServices;
    using RallaVik.SharePoint.WebServices.Core;
    using RallaVik.SharePoint.WebServices.DMF;

    using Microsoft.SharePoint.Client;
    using Field = Microsoft.SharePoint.Client.Field;

    using Owin;

    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Linq;
    using System.ServiceModel;
    using System.Threading.Tasks;
    using System.Xml.Linq;


    using RequestHelper = RallaVik.DMF.LocalService.Utilities.RequestHelper;

    public partial class LocalDMFService : ILocalDMFService, ILocalDMFServiceNoCallBack, IRegistryServices, IRegistryServicesNoCallBack

    {
        /// <summary>
        /// Makes sure the root web of the site collection at webUrl has the Email content type,
        /// linked to eighteen columns, creating whatever is missing. Returns an empty string when
        /// the type already exists or was created, and the exception message when any step throws;
        /// errors are also written to the trace.
        /// </summary>
        public string AddEmailContentType(string webUrl)
        {
            // Stays empty on every successful path, so callers can treat any non-empty value as an
            // error message.
            var result = string.Empty;

            // Receives the columns from fieldIds that already exist on the root web; it is filled
            // only after the first ExecuteQuery.
            var currentFields = new List<Field>();

            // One deferred query result per entry in fieldIds; each is populated only by the
            // ExecuteQuery that follows.
            var iqEnumerable = new List<IEnumerable<Field>>();

            var contentTypes = new List<ContentType>();

            var iqContentTypeEnumerable = new List<IEnumerable<ContentType>>();

            // The context is disposed when the using block ends, including after a caught
            // exception.
            using (var ctx = new miveRenClientContext(webUrl, false))
            {
                try
                {
                    var site = ctx.Site;

                    var rootWeb = site.RootWeb;

                    // Eighteen column IDs. Each has a matching existence check and AddFieldAsXml
                    // block below, and the same list drives the FieldLinks loop, so adding a
                    // column means extending both this list and the add region with the same ID.
                    var fieldIds = new List<string>
                                       {
                                           "6775ca14-9bcd-4568-a8cb-6a6e7d2bd402",

                                           "38d73b32-349d-4695-914a-72aaaf1839cd",

                                           "f8706816-413b-4e25-8972-b69ed7ee0487",

                                           "8918ff3f-2d47-479f-afbc-ed71571e8ae2",

                                           "c218c8ad-942f-45d0-9735-6e30d11fac2a",

                                           "05619d50-29e0-4e67-8563-4d1b69fb9cb2",

                                           "e160c0b3-fe16-4132-84dc-bf82837c6cc8",

                                           "e25e461e-afed-4984-9834-153b65f8055f",

                                           "5a71bcfa-ccd5-4f24-af52-8ed5df336668",

                                           "d9f27c42-fe75-4d0f-881b-e353638a13e4",

                                           "4af91665-7ec3-4ba3-a262-54652bd8b473",

                                           "83599b91-819f-4974-a9e0-31bb64570a5a",

                                           "2b419db5-4e99-4da1-8ac2-327409ba562d",

                                           "11196889-ccb9-43f6-a378-7a1d2ae1ae92",

                                           "ca6d4bf6-f9fe-46c4-ae52-45f4b5d9dc7a",

                                           "8a522278-4487-459c-ae7b-e96f6ee55020",

                                           "ca0f980f-8f12-4c3c-9054-cfb9cb8e0d54",

                                           "00e8ec3b-060c-4532-85c7-475f46169d42"
                                       };

                    var collFields = rootWeb.Fields;

                    // Queues one filtered query per ID instead of loading the whole Fields
                    // collection; nothing is sent to the server until ExecuteQuery.
                    foreach (var fieldId in fieldIds)
                    {
                        // The Guid comparison is translated into a server-side filter, so each
                        // query yields zero or one field.
                        var field = collFields.Where(f => f.Id == new Guid(fieldId));

                        var fields = ctx.LoadQuery(field);

                        iqEnumerable.Add(fields);
                    }

                    // Looks the content type up by its fixed string ID; the same ID is used for
                    // the count check and for creation below.
                    var ccontentTypes = rootWeb.ContentTypes.Where(c => c.StringId == "0x010100776D10CC9E0943CEA6FE18350BDDD96C");

                    var ssiContentTypes = ctx.LoadQuery(ccontentTypes);

                    iqContentTypeEnumerable.Add(ssiContentTypes);

                    // A single round trip answers all nineteen queued queries: eighteen column
                    // lookups and one content type lookup.
                    ctx.ExecuteQuery();

                    // The list always holds one entry per ID, so this branch runs; flattening
                    // gives currentFields only the columns the server actually returned.
                    if (iqEnumerable.FirstOrDefault() != null)
                    {
                        iqEnumerable.ForEach(
                            fq =>
                                {
                                    // For example, if only the CC and From columns exist,
                                    // currentFields ends with two entries and the other sixteen
                                    // checks below see a count of zero.
                                    fq.ToList().ForEach(iq => { currentFields.Add(iq); });
                                });
                    }

                    // Same flattening for the content type query, which returns zero or one item.
                    if (iqContentTypeEnumerable.FirstOrDefault() != null)
                    {
                        iqContentTypeEnumerable.ForEach(
                            fq =>
                                {
                                    fq.ToList()
                                        .ForEach(
                                            iq =>
                                                {

                                                    contentTypes.Add(iq);
                                                });
                                });
                    }

                    // Zero means the content type is missing. Any other value skips all creation,
                    // even if some columns are absent, and the method returns an empty string.
                    var emailContentType = contentTypes.Count(i => i.StringId == "0x010100776D10CC9E0943CEA6FE18350BDDD96C");

                    if (emailContentType == 0)
                    {
                        // Only queued here; the content type is created on the server by the
                        // ExecuteQuery at the end of this branch, together with the columns and
                        // links.
                        ContentType oContentType1 = rootWeb.ContentTypes.Add(
                            new ContentTypeCreationInformation()
                                {
                                    Name = "Email",

                                    Id = "0x010100776D10CC9E0943CEA6FE18350BDDD96C",

                                    Group = "RallaVik DMF Content Types"
                                });

                        #region Add Fields

                        // Each block below follows one pattern: count the ID in currentFields and,
                        // on zero, queue the column's XML. The XML carries the same fixed ID, so
                        // the later GetById finds the new column in the same batch, and a rerun
                        // finds it and does not add it twice.
                        var iCount = currentFields.Count(i => i.Id == new Guid("6775ca14-9bcd-4568-a8cb-6a6e7d2bd402"));

                        if (iCount == 0)
                        {
                            // The false argument keeps the column out of the default view, and
                            // AddFieldInternalNameHint makes SharePoint take the Name attribute as
                            // the internal name, so formulas below can refer to it as
                            // mvAttach_x0020_Count.
                            rootWeb.Fields.AddFieldAsXml(
                                @"<Field Name='mvAttach_x0020_Count' ID='{6775ca14-9bcd-4568-a8cb-6a6e7d2bd402}' Type='Number' DisplayName='Attach Count' Required='FALSE' Indexed='FALSE' MaxLength='255' Group='RallaVik DMF Columns' StaticName = 'mvAttach_x0020_Count' ShowInNewForm = 'FALSE' ShowInDisplayForm='TRUE' ShowInFileDlg='FALSE' ShowInEditForm='FALSE' />",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        // BCC, CC, From and the text columns that follow share the same definition
                        // shape: Text, up to 255 characters, hidden from the new and edit forms,
                        // shown on the display form.
                        var iBcc = currentFields.Count(i => i.Id == new Guid("38d73b32-349d-4695-914a-72aaaf1839cd"));

                        if (iBcc == 0)
                        {
                            rootWeb.Fields.AddFieldAsXml(
                                @"<Field Name='mvBCC' ID='{38d73b32-349d-4695-914a-72aaaf1839cd}' Type='Text' DisplayName='BCC' Required='FALSE' Indexed='FALSE' MaxLength='255' Group='RallaVik DMF Columns' StaticName='mvBCC' ShowInNewForm='FALSE' ShowInDisplayForm='TRUE' ShowInFileDlg='FALSE' ShowInEditForm='FALSE' />",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        var mvCc = currentFields.Count(i => i.Id == new Guid("f8706816-413b-4e25-8972-b69ed7ee0487"));

                        if (mvCc == 0)
                        {
                            rootWeb.Fields.AddFieldAsXml(
                                @"<Field Name='mvCC' ID='{f8706816-413b-4e25-8972-b69ed7ee0487}' Type='Text' DisplayName='CC' Required='FALSE' Indexed='FALSE' MaxLength='255' Group='RallaVik DMF Columns' StaticName='mvCC' ShowInNewForm='FALSE' ShowInDisplayForm='TRUE' ShowInFileDlg='FALSE' ShowInEditForm='FALSE' />",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        // This column must exist or be queued before mvSubject, whose formula
                        // refers to it by internal name.
                        var mvConversationTopic = currentFields.Count(i => i.Id == new Guid("8918ff3f-2d47-479f-afbc-ed71571e8ae2"));

                        if (mvConversationTopic == 0)
                        {
                            rootWeb.Fields.AddFieldAsXml(
                                @"<Field Name='mvConversationTopic' ID='{8918ff3f-2d47-479f-afbc-ed71571e8ae2}' Type='Text' DisplayName='Conversation Topic' Required='FALSE' Indexed='FALSE' MaxLength='255' Group='RallaVik DMF Columns' StaticName='mvConversationTopic' ShowInNewForm='FALSE' ShowInDisplayForm='TRUE' ShowInFileDlg='FALSE' ShowInEditForm='FALSE' />",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        var mvFrom = currentFields.Count(i => i.Id == new Guid("c218c8ad-942f-45d0-9735-6e30d11fac2a"));

                        if (mvFrom == 0)
                        {
                            rootWeb.Fields.AddFieldAsXml(
                                @"<Field Name='mvFrom' ID='{c218c8ad-942f-45d0-9735-6e30d11fac2a}' Type='Text' DisplayName='From' Required='FALSE' Indexed='FALSE' MaxLength='255' Group='RallaVik DMF Columns' StaticName='mvFrom' ShowInNewForm='FALSE' ShowInDisplayForm='TRUE' ShowInFileDlg='FALSE' ShowInEditForm='FALSE' />",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        var mvImportance = currentFields.Count(i => i.Id == new Guid("05619d50-29e0-4e67-8563-4d1b69fb9cb2"));

                        if (mvImportance == 0)
                        {
                            rootWeb.Fields.AddFieldAsXml(
                                @"<Field Name='mvImportance' ID='{05619d50-29e0-4e67-8563-4d1b69fb9cb2}' Type='Text' DisplayName='Importance' Required='FALSE' Indexed='FALSE' MaxLength='255' Group='RallaVik DMF Columns' StaticName='mvImportance' ShowInNewForm='FALSE' ShowInDisplayForm='TRUE' ShowInFileDlg='FALSE' ShowInEditForm='FALSE' />",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        // Message ID is a plain text column like the others; nothing here enforces
                        // uniqueness.
                        var mvMessageID = currentFields.Count(i => i.Id == new Guid("e160c0b3-fe16-4132-84dc-bf82837c6cc8"));

                        if (mvMessageID == 0)
                        {
                            rootWeb.Fields.AddFieldAsXml(
                                @"<Field Name='mvMessageID' ID='{e160c0b3-fe16-4132-84dc-bf82837c6cc8}' Type='Text' DisplayName='Message ID' Required='FALSE' Indexed='FALSE' MaxLength='255' Group='RallaVik DMF Columns' StaticName='mvMessageID' ShowInNewForm='FALSE' ShowInDisplayForm='TRUE' ShowInFileDlg='FALSE' ShowInEditForm='FALSE' />",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        var mvOriginalAuthor = currentFields.Count(i => i.Id == new Guid("e25e461e-afed-4984-9834-153b65f8055f"));

                        if (mvOriginalAuthor == 0)
                        {
                            rootWeb.Fields.AddFieldAsXml(
                                @"<Field Name='mvOriginal_x0020_Author' ID='{e25e461e-afed-4984-9834-153b65f8055f}' Type='Text' DisplayName='Original Author' Required='FALSE' Indexed='FALSE' MaxLength='255' Group='RallaVik DMF Columns' StaticName='mvOriginal_x0020_Author' ShowInNewForm='FALSE' ShowInDisplayForm='TRUE' ShowInFileDlg='FALSE' ShowInEditForm='FALSE' />",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        var mvOriginalCreated = currentFields.Count(i => i.Id == new Guid("5a71bcfa-ccd5-4f24-af52-8ed5df336668"));

                        if (mvOriginalCreated == 0)
                        {
                            // DateTime columns differ from the text ones: Format='DateTime' stores
                            // date and time, CalType='0' is the calendar type, and no MaxLength is
                            // given.
                            rootWeb.Fields.AddFieldAsXml(
                                @"<Field Name='mvOriginal_x0020_Created' ID='{5a71bcfa-ccd5-4f24-af52-8ed5df336668}' FromBaseType='FALSE' Type='DateTime' DisplayName='Original Created' Required='FALSE' Indexed='FALSE' Format='DateTime' Group='RallaVik DMF Columns' StaticName='mvOriginal_x0020_Created' CalType='0' ShowInNewForm='FALSE' ShowInDisplayForm='TRUE' ShowInFileDlg='FALSE' ShowInEditForm='FALSE' />",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        var mvOriginalModified = currentFields.Count(i => i.Id == new Guid("d9f27c42-fe75-4d0f-881b-e353638a13e4"));

                        if (mvOriginalModified == 0)
                        {
                            rootWeb.Fields.AddFieldAsXml(
                                @"<Field Name='mvOriginal_x0020_Modified' ID='{d9f27c42-fe75-4d0f-881b-e353638a13e4}' FromBaseType='FALSE' Type='DateTime' DisplayName='Original Modified' Required='FALSE' Indexed='FALSE' Format='DateTime' Group='RallaVik DMF Columns' StaticName='mvOriginal_x0020_Modified' CalType='0' ShowInNewForm='FALSE' ShowInDisplayForm='TRUE' ShowInFileDlg='FALSE' ShowInEditForm='FALSE' />",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        var mvOriginalProducer = currentFields.Count(i => i.Id == new Guid("4af91665-7ec3-4ba3-a262-54652bd8b473"));

                        if (mvOriginalProducer == 0)
                        {
                            rootWeb.Fields.AddFieldAsXml(
                                @"<Field Name='mvOriginal_x0020_Producer' ID='{4af91665-7ec3-4ba3-a262-54652bd8b473}' Type='Text' DisplayName='Original Producer' Required='FALSE' Indexed='FALSE' MaxLength='255' Group='RallaVik DMF Columns' StaticName='mvOriginal_x0020_Producer' ShowInNewForm='FALSE' ShowInDisplayForm='TRUE' ShowInFileDlg='FALSE' ShowInEditForm='FALSE' />",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        // Received Time uses the same DateTime definition as the other date
                        // columns.
                        var mvReceivedTime = currentFields.Count(i => i.Id == new Guid("83599b91-819f-4974-a9e0-31bb64570a5a"));

                        if (mvReceivedTime == 0)
                        {
                            rootWeb.Fields.AddFieldAsXml(
                                @"<Field Name='mvReceivedTime' ID='{83599b91-819f-4974-a9e0-31bb64570a5a}' FromBaseType='FALSE' Type='DateTime' DisplayName='Received Time' Required='FALSE' Indexed='FALSE' Format='DateTime' Group='RallaVik DMF Columns' StaticName='mvReceivedTime' CalType='0' ShowInNewForm ='FALSE' ShowInDisplayForm='TRUE' ShowInFileDlg='FALSE' ShowInEditForm='FALSE' />",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        var mvSensitivity = currentFields.Count(i => i.Id == new Guid("2b419db5-4e99-4da1-8ac2-327409ba562d"));

                        if (mvSensitivity == 0)
                        {
                            rootWeb.Fields.AddFieldAsXml(
                                @"<Field Name='mvSensitivity' ID='{2b419db5-4e99-4da1-8ac2-327409ba562d}' Type='Text' DisplayName='Sensitivity' Required='FALSE' Indexed='FALSE' MaxLength='255' Group='RallaVik DMF Columns' StaticName='mvSensitivity' ShowInNewForm='FALSE' ShowInDisplayForm='TRUE' ShowInFileDlg='FALSE' ShowInEditForm='FALSE' />",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        var mvSentOn = currentFields.Count(i => i.Id == new Guid("11196889-ccb9-43f6-a378-7a1d2ae1ae92"));

                        if (mvSentOn == 0)
                        {
                            rootWeb.Fields.AddFieldAsXml(
                                @"<Field Name='mvSentOn' ID='{11196889-ccb9-43f6-a378-7a1d2ae1ae92}' FromBaseType='FALSE' Type='DateTime' DisplayName='Sent On' Required='FALSE' Indexed='FALSE' Format='DateTime' Group='RallaVik DMF Columns' StaticName='mvSentOn' CalType='0' ShowInNewForm='FALSE' ShowInDisplayForm='TRUE' ShowInFileDlg='FALSE' ShowInEditForm = 'FALSE' />",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        var mvTo = currentFields.Count(i => i.Id == new Guid("ca6d4bf6-f9fe-46c4-ae52-45f4b5d9dc7a"));

                        if (mvTo == 0)
                        {
                            rootWeb.Fields.AddFieldAsXml(
                                @"<Field Name='mvTo' ID='{ca6d4bf6-f9fe-46c4-ae52-45f4b5d9dc7a}' Type='Text' DisplayName='To' Required='FALSE' Indexed='FALSE' MaxLength='255' Group='RallaVik DMF Columns' StaticName='mvTo' ShowInNewForm='FALSE' ShowInDisplayForm='TRUE' ShowInFileDlg='FALSE' ShowInEditForm = 'FALSE' />",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        // Checks for the calculated attachments column, whose ID is the sixteenth
                        // entry in fieldIds.
                        var hasTasks = currentFields.Count(i => i.Id == new Guid("8a522278-4487-459c-ae7b-e96f6ee55020"));

                        if (hasTasks == 0)
                        {
                            // Read-only calculated Boolean built from the attach count column,
                            // which is queued earlier in the same batch. Tracing the formula: a
                            // count of 3 gives INT(3) > 0, which is true; a count of 0 gives
                            // false. The &gt; is the XML escape for the greater-than sign.
                            rootWeb.Fields.AddFieldAsXml(
                                "<Field Name='mvHasAttachments' ID='{8a522278-4487-459c-ae7b-e96f6ee55020}' Type='Calculated' DisplayName='Attachments' Indexed='FALSE' ReadOnly='TRUE' Format='DateOnly' ResultType='Boolean' Group='RallaVik DMF Columns' StaticName='mvHasAttachments' Required='FALSE'><Formula>=INT(mvAttach_x0020_Count)&gt; 0 </Formula>"

                                + "<FieldRefs><FieldRef Name='mvAttach_x0020_Count' ID ='{6775ca14-9bcd-4568-a8cb-6a6e7d2bd402}' /></FieldRefs></Field>",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        // Subject is computed from stored data and never entered directly.
                        var mvSubject = currentFields.Count(i => i.Id == new Guid("ca0f980f-8f12-4c3c-9054-cfb9cb8e0d54"));

                        if (mvSubject == 0)
                        {
                            // The Subject value is a copy of mvConversationTopic, so it changes
                            // whenever that column changes.
                            rootWeb.Fields.AddFieldAsXml(
                                "<Field Name='mvSubject' ID='{ca0f980f-8f12-4c3c-9054-cfb9cb8e0d54}' Type='Calculated' DisplayName='Subject' ReadOnly='TRUE' ResultType='Text' Group='RallaVik DMF Columns' StaticName='mvSubject' CalType='0' ShowInNewForm='FALSE' ShowInDisplayForm='TRUE' ShowInFileDlg='FALSE' ShowInEditForm='FALSE'>"

                                + "<Formula>=mvConversationTopic</Formula>"

                                + "<FieldRefs><FieldRef Name='mvConversationTopic' ID='{8918ff3f-2d47-479f-afbc-ed71571e8ae2}'/></FieldRefs></Field>",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        // Tracking Tag is the last ID in fieldIds and the last column in the add
                        // region.
                        var mvTrackingTag = currentFields.Count(i => i.Id == new Guid("00e8ec3b-060c-4532-85c7-475f46169d42"));

                        if (mvTrackingTag == 0)
                        {
                            rootWeb.Fields.AddFieldAsXml(
                                @"<Field Name='mvTrackingTag' ID='{00e8ec3b-060c-4532-85c7-475f46169d42}' Type='Text' DisplayName='Tracking Tag' Required='FALSE' Indexed='FALSE' MaxLength='255' Group='RallaVik DMF Columns' StaticName='mvTrackingTag' ShowInNewForm='FALSE' ShowInDisplayForm='TRUE' ShowInFileDlg='FALSE' ShowInEditForm='FALSE' />",

                                false,

                                AddFieldOptions.AddFieldInternalNameHint);
                        }

                        #endregion Add Fields

                        // Links all eighteen columns, both existing and newly queued, in the order
                        // of fieldIds. GetById resolves on the server within the same batch, so
                        // columns added above can be linked before they have ever been loaded.
                        foreach (var fieldId in fieldIds)
                        {
                            var field = collFields.GetById(new Guid(fieldId));

                            oContentType1.FieldLinks.Add(
                                new FieldLinkCreationInformation()
                                    {
                                        Field = field
                                    });
                        }

                        // Passing true pushes the change down to any content types that inherit
                        // from this one.
                        oContentType1.Update(true);

                        // The second round trip creates the content type, the missing columns and
                        // the links together. If it throws, the catch below returns the server's
                        // message.
                        ctx.ExecuteQuery();
                    }

                    // Reached after either branch without an exception, so success always returns
                    // an empty string.
                    result = string.Empty;
                }
                catch (Exception excp)
                {
                    // The full exception, including its stack, goes to the trace, while the caller
                    // gets only the message.
                    DMFUtilities.Trace.WriteError(excp.ToString());

                    result = excp.Message;
                }
            }

            // An empty string here means the content type existed or was created; anything else is
            // an error message.
            return result;
        }

        /// <summary>
        /// Executes a command issued by the web service.
        /// </summary>
        /// <param name="command">To be executed as sent by web service.</param>
        public void ExecuteCommand(RemoteCommand command)
        {
            // ProcessCallbacks supplies each callback to this lambda. Every call is started with
            // Task.Run, so this method returns without waiting for ProcessExecuteCommand, and an
            // exception in a callback surfaces only in its own task.
            ProcessCallbacks(LocalServiceCallbackSubscribers, (IMessageCallbacks callback) =>

                                                                  {
                                                                      Task.Run(
                                                                          () =>

                                                                              {
                                                                                  callback.ProcessExecuteCommand(command);
                                                                              });
                                                                  });
        }

        /// <summary>
        /// Caches the term sets used by the taxonomy fields of a list.
        /// </summary>
        /// <param name="webUrl">The site url.</param>
        /// <param name="listId">The unique identifier for the list containing the taxonomy fields.</param>
        /// <remarks>How it's done.
        /// SharePoint REST webservice takes times to return termset items to the client.
        /// So we do a call to the service in the background to cache the termsets used in the list along with their terms.
        /// We first retrieve the term store id, termsetid and anchorid for each of the taxonomy fields.
        /// We then drop any cached copy of the termset and get the termset again from the service in an OM call.
        /// The termsets are cached locally for faster retrieval later.
        /// </remarks>
        public void CacheLiteTermSets(string webUrl, string listId)
        {
            // Every failure, from a null webUrl to a failed request, ends in the outer catch and
            // is dropped, so callers get no signal that caching did not happen.
            try
            {
                // Removes all trailing slashes, so "sites/a/" and "sites/a//" both become
                // "sites/a" and the list URL below has a single separator.
                webUrl = webUrl.TrimEnd(new[] { '/' });

                // Selects only the taxonomy settings of fields whose SchemaXml contains "SspId",
                // so non-taxonomy fields are filtered out on the server.
                var uri = webUrl + "/_api/web/Lists(guid'" + listId +

                          "')/Fields?$select=SspId,TermSetId,AnchorId&$filter=substringof('SspId',SchemaXml)";

                // The key includes the full REST URL, so each list on each web gets its own cached
                // copy of this field metadata.
                var cacheKey = LocalServiceCache.BuildCacheKey("RESTUrl", uri);

                // A cached response is reused without contacting the server, so newly added
                // taxonomy fields are not seen until this entry leaves the cache.
                if (!LocalServiceCache.Default.TryGetValue(cacheKey, out XDocument x))
                {
                    x = RequestHelper.GetXmlRequestData(uri, webUrl);

                    // A null response is not cached, so a later call retries the request.
                    if (x == null)
                    {
                        return;
                    }
                    LocalServiceCache.Default.Set(cacheKey, x);
                }

                // One atom entry per taxonomy field; each is handled on its own so one bad entry
                // does not stop the rest.
                foreach (var f in from entries in x.Descendants(atom + "entry") select entries)
                {
                    try
                    {
                        // All three values must be present and parse as GUIDs. A missing element
                        // throws on .Value and a malformed one throws in the Guid constructor, and
                        // the inner catch then skips that field.
                        var sspId = new Guid(f.Descendants(d + "SspId").FirstOrDefault().Value);

                        var termSetId = new Guid(f.Descendants(d + "TermSetId").FirstOrDefault().Value);

                        var anchorId = new Guid(f.Descendants(d + "AnchorId").FirstOrDefault().Value);

                        // Term sets are keyed by term set ID alone, so two fields that use the
                        // same term set refresh a single cache entry.
                        var termSetCacheKey = LocalServiceCache.BuildCacheKey("TermSet", termSetId.ToString());

                        // The old copy is removed before the fetch, so if GetTermSetObject throws,
                        // the entry stays absent rather than stale.
                        LocalServiceCache.Default.Remove(termSetCacheKey);

                        // Fetched from the server on every call, unlike the field metadata above,
                        // so the term set cache is refreshed each time this method runs.
                        var ts = LiteServerUtils.GetTermSetObject(webUrl, termSetId, sspId);

                        LocalServiceCache.Default.Set(termSetCacheKey, ts);
                    }
                    catch
                    {
                        // ignored
                    }
                }
            }
            catch
            {
                // ignored
            }
        }

    }
}
