/*
 * Keeps only the definition id of a CSOM feature.
 */
using System;
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.PnpCore.Domain.Csom
{
    public class CsomFeature
    {
        public Guid DefinitionId { get; private set; }

        public CsomFeature(Feature feature)
        {
            DefinitionId = feature.DefinitionId;
        }
    }
}
