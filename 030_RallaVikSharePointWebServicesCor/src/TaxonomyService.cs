using RallaVik.SharePoint.WebServices.Core.Taxonomy;
using System;

namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// Wraps taxonomyclientservice.asmx. Every method returns the server's XML as a string, and the
    /// result of invokeWebMethod is cast to that type.
    /// </summary>
    public abstract class TaxonomyService : mvSPwebService<Taxonomywebservice>
    {
        public TaxonomyService(string serverPath)
            : base(serverPath)
        {
            this.serviceRelPath = "/_vti_bin/taxonomyclientservice.asmx";
        }
        public TaxonomyService(string serverPath, bool isWebpath)
            : base(serverPath, isWebpath)
        {
            this.serviceRelPath = "/_vti_bin/taxonomyclientservice.asmx";
        }

        private Taxonomywebservice taxonomyservice => service;

        public string AddTerms(Guid sharedServiceId, Guid termSetId, int lcid, string newTerms)
        {
            return (string)invokeWebMethod(() => taxonomyservice.AddTerms(sharedServiceId, termSetId, lcid, newTerms));
        }
        public string GetTermSets(string sharedServiceIds, string termSetIds, int lcid, string clientTimeStamps, string clientVersions, out string serverTermSetTimeStampXml)
        {
            // A lambda cannot assign an out parameter directly, so the value is captured in a
            // local and copied out after the call. If the call does not set it, the caller gets an
            // empty string.
            var serverTimeStampXml = string.Empty;

            var termSets = (string)invokeWebMethod(() => taxonomyservice.GetTermSets(sharedServiceIds, termSetIds, lcid, clientTimeStamps, clientVersions, out serverTimeStampXml));
            serverTermSetTimeStampXml = serverTimeStampXml;
            return termSets;
        }
        public string GetTermsByLabel(string label, int lcid, StringMatchOption matchOption, int resultCollectionSize, string termIds, bool addIfNotFound)
        {
            // The addIfNotFound flag is passed through unchanged, so whether terms are created
            // when no match exists is decided by the server.
            return (string)invokeWebMethod(() => taxonomyservice.GetTermsByLabel(label, lcid, matchOption, resultCollectionSize, termIds, addIfNotFound));
        }

        /// <summary>
        /// If the GetChildTermsInTerm method finds one or more child terms in a term, it responds with xml that is formatted as a collection of TermData elements.
        /// For more information about the structure of this XML data, check out THE SCHEMA DEFINITION OF HIERARCHICAL SET OF TERMS XML[MS-TMWS]: Taxonomy Web Service Protocol Specification
        /// </summary>
        /// <param name="sspId">Guid object that represents the ID of the shared service provider for the Managed Metadata Service application that contains the indicated term</param>
        /// <param name="lcid">The Language Culture ID (for more information see [MS-LCID]: Windows Language Code Identifier  (LCID) Reference) of the language that you want to use for labels when the GetChildTermsInTerm method responds to the request. You can also specify an LCID  of 0, which means that the method will return the labels in the default language of the term set.</param>
        /// <param name="termId">Guid object that represents the ID of the term whose child terms you want to find. Your call to GetChildTermsInTerm must specify either the parent term ID (the default value) or child term IDs. You cannot specify both parameters.</param>
        /// <param name="termSetId">Guid object that represents the ID of the term set that contains the specified term. Only the child terms and relationships for this term set will be affected by the call to GetChildTermsInTerm, even if the term represented by the termId parameter is a member of multiple term sets. The default value is the GUID value of the term set that your term belongs to (the root term set).</param>
        /// <returns></returns>
        public string GetChildTermsInTerm(Guid sspId, int lcid, Guid termId, Guid termSetId)
        {
            return (string)invokeWebMethod(() => taxonomyservice.GetChildTermsInTerm(sspId, lcid, termId, termSetId));
        }

        public string GetChildTermsInTermSet(Guid sspId, int lcid, Guid termSetId)
        {
            return (string)invokeWebMethod(() => taxonomyservice.GetChildTermsInTermSet(sspId, lcid, termSetId));
        }

        /// <summary>
        /// The termIds string is forwarded unchanged, so its format must match what the service
        /// expects.
        /// </summary>
        public string GetKeywordTermsByGuids(string termIds, int lcid)
        {
            return (string)invokeWebMethod(() => taxonomyservice.GetKeywordTermsByGuids(termIds, lcid));
        }
    }
}
