/*
 * Taxonomy field snapshot that adds keyword status, group and term set id to the base field data.
 */
using System;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Taxonomy;

namespace RallaVik.DMF.PnpCore.Domain.Csom
{
    public class CsomTaxonomyField : CsomField
    {
        public bool IsKeyword { get; private set; }
        public string TermGroupName { get; private set; }
        public Guid TermSetId { get; private set; }
        public string TermSetName { get; private set; }

        public CsomTaxonomyField(TaxonomyField taxonomyField) : base(taxonomyField)
        {
            IsKeyword = taxonomyField.IsKeyword;
            TermGroupName = taxonomyField.Group;
            TermSetId = taxonomyField.TermSetId;
            // TermSetName is filled from the field's Title, not from the term set itself.
            TermSetName = taxonomyField.Title;
        }
    }
}
