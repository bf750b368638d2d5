/*
 * Gathers into one static list the types that may appear inside an object graph being serialized,
 * so a serializer can be told about them ahead of time. The list is built once, when the class is
 * first used, and GetKnownTypes hands that same instance to every caller. Enums, generic types and
 * artifact types from several namespaces sit side by side. The using aliases make each short
 * artifact name resolve to the SharePointArtifacts type.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using RallaVik.SharePoint.Types;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.ServiceTypes.DataContracts;
using RallaVik.DMF.ServiceTypes.Rest;
using RallaVik.DMF.SharePointArtifacts;
using miveRenSite = RallaVik.DMF.SharePointArtifacts.miveRenSite;
using miveRenList = RallaVik.DMF.SharePointArtifacts.miveRenList;
using miveRenFolder = RallaVik.DMF.SharePointArtifacts.miveRenFolder;
using TaxonomyTerm = RallaVik.DMF.SharePointArtifacts.TaxonomyTerm;

namespace RallaVik.DMF.ServiceTypes
{
    public static class BaseKnownTypes
    {
        /// <summary>
        /// Generic types appear only in closed forms such as UserOption&lt;bool&gt; or
        /// List&lt;TaxonomyTerm&gt;. A UserOption with any other type argument has no entry here
        /// and needs its own line.
        /// </summary>
        public static IEnumerable<Type> Types { get; } = new List<Type>
        {
            typeof(UserOptions),

            typeof(ServerType),
            typeof(Server),

            typeof(MetadataNavigationFields),
            typeof(miveRenWebApp),
            typeof(miveRenSite),
            typeof(miveRenList),
            typeof(miveRenFolder),
            typeof(miveRenList),
            typeof(miveRenLiteList),
            typeof(SPBasePermissions),
            typeof(miveRenTerm),
            typeof(miveRenTermSet),
            typeof(miveRenWeb),
            typeof(miveRenContentType),
            typeof(SearchControlDefinition<string>),
            typeof(BDCResult),
            typeof(TaxonomyTerm),
            typeof(List<TaxonomyTerm>),
            typeof(TaxonomyTermSet),
            typeof(miveRenFieldCalculated),
            typeof(TraceLevel),
            typeof(miveRenContentType),
            typeof(CopyMigrationInfo),
            typeof(CopyJobProgress),
            typeof(SharingOptions),
            typeof(HubSites),

            typeof(PredictiveFilingLevel),
            typeof(PredictiveFilingType),
            typeof(SaveAttachmentsOption),
            typeof(MaxFileUploadExceededBehaviourType),
            typeof(ProfilingOption),
            typeof(DisplayFoldersInFileListOption),

            typeof(UserOptionAttribute),
            typeof(UserOption<string>),
            typeof(UserOption<bool>),
            typeof(UserOption<int>),
            typeof(UserOption<TraceLevel>),
            typeof(UserOption<PredictiveFilingLevel>),
            typeof(UserOption<PredictiveFilingType>),
            typeof(UserOption<SaveAttachmentsOption>),
            typeof(UserOption<MaxFileUploadExceededBehaviourType>),
            typeof(UserOption<ProfilingOption>),
            typeof(UserOption<DisplayFoldersInFileListOption>)
        };

        /// <summary>
        /// Return the fully combined list of known types that an object graph might have to support to
        /// serialize and deserialze properly.
        /// </summary>
        /// <param name="provider">unused</param>
        public static IEnumerable<Type> GetKnownTypes(ICustomAttributeProvider provider)
        {
            // The provider argument is never read, so whichever member asks, the answer is the
            // same sequence held in Types.
            return Types;
        }
    }
}
