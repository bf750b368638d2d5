using System;
using Microsoft.SharePoint.Client;
using System.Text.RegularExpressions;

namespace RallaVik.DMF.PnpCore.Domain.Csom
{
    public class CsomContentType
    {
        public readonly string Id;
        public readonly string Name;
        public readonly string SchemaXml;

        /// <summary>
        /// Upper-cased Id used as a case-insensitive lookup key; throws if Id is null.
        /// </summary>
        public string IdHashCode => Id.ToUpper();

        /// <summary>
        /// Counts a content type as RallaVik if any attribute value starts with "mv"
        /// (case-sensitive) or the text "RallaVik" appears anywhere in any case.
        /// </summary>
        public bool IsRallaVik()
        {
            if(!HasSchemaXml) return false;

            var matchesPrameter = Regex.Matches(SchemaXml, "Name=\"mv", RegexOptions.None, TimeSpan.FromMilliseconds(500)).Count > 0;
            var matchesSourceAttribute = Regex.Matches(SchemaXml, "RallaVik", RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(500)).Count > 0;

            return (matchesPrameter || matchesSourceAttribute);
        }

        public bool HasSchemaXml => !string.IsNullOrWhiteSpace(SchemaXml);

        public CsomContentType(ContentType contentType)
        {
            this.Id = contentType.Id.StringValue;
            this.Name = contentType.Name;
            this.SchemaXml = contentType.SchemaXml;
        }
    }
}
