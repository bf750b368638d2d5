/*
 * Snapshot of a CSOM list template's internal name, display name, feature id and template type
 * number, with an upper-cased name to use as a lookup key.
 */
using System;
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.PnpCore.Domain.Csom
{
    public class CsomListTemplate
    {
        /// <summary>
        /// InternalName must be non-null, or ToUpper throws.
        /// </summary>
        public string InternalNameHashCode => InternalName.ToUpper();
        public string InternalName { get; private set; }
        public string Name { get; private set; }
        public Guid FeatureId { get; private set; }
        public int ListTemplateTypeKind { get; private set; }

        public CsomListTemplate(ListTemplate listTemplate)
        {
            InternalName = listTemplate.InternalName;
            Name = listTemplate.Name;
            FeatureId = listTemplate.FeatureId;
            ListTemplateTypeKind = listTemplate.ListTemplateTypeKind;
        }
    }
}
