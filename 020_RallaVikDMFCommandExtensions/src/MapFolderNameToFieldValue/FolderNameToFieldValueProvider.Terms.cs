using System;
using Microsoft.SharePoint.Client.Taxonomy;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.Interop;

namespace RallaVik.DMF.CommandExtensions.MapFolderNameToFieldValue
{
    public partial class FolderNameToFieldValueProvider
    {
        /// <summary>
        /// The terms of the term set whose label is the name, in the field's language; null when the lookup fails.
        /// </summary>
        private static TermCollection GetTermCollectionFromClientContext(string name, string termSetId, string webUrl, int lcid)
        {
            try
            {
                using (var context = AsyncHelper.RunSync(() => AuthenticationManager.GetAuthenticatedContextAsync(webUrl)))
                {
                    var termStore = TaxonomySession.GetTaxonomySession(context).GetDefaultSiteCollectionTermStore();
                    var terms = termStore.GetTermSet(new Guid(termSetId)).GetTerms(new LabelMatchInformation(context)
                    {
                        TermLabel = name,
                        Lcid = lcid,
                        DefaultLabelOnly = false,
                        StringMatchOption = StringMatchOption.ExactMatch,
                        TrimUnavailable = true
                    });
                    context.Load(terms, t => t.Include(term => term.Id, term => term.Labels, term => term.PathOfTerm));
                    context.ExecuteQuery();
                    return terms;
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                return null;
            }
        }
    }
}
