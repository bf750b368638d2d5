/*
 * Immutable snapshot of a CSOM list's template, type, visibility, identity and schema XML, copied
 * once in the constructor. Its predicates decide whether the list is a document library, the
 * default library, or a RallaVik list, based on those copied values.
 */
using System;
using Microsoft.SharePoint.Client;
using System.Text.RegularExpressions;

namespace RallaVik.DMF.PnpCore.Domain.Csom
{
    public class CsomListBase
    {
        public bool IsApplicationList { get; private set; }
        public string DocumentTemplateUrl { get; private set; }
        public string Description { get; private set; }
        public Guid Id { get; private set; }
        public string RelativeSiteUrl { get; private set; }
        public string Title { get; private set; }
        public int BaseTemplate { get; private set; }
        public BaseType BaseType { get; private set; }
        public bool Hidden { get; private set; }

        public bool IsDocumentLibrary()
        {
            // Parsing the constant always yields 101, so the test amounts to a DocumentLibrary
            // base type with base template 101.
            bool isParsed = int.TryParse("101", out int documentLibraryBaseTemplateNo);

            return (BaseType == BaseType.DocumentLibrary && isParsed && BaseTemplate == documentLibraryBaseTemplateNo);
        }

        public bool IsDefaultDocumentLibrary()
        {
            // The default library must also have a document template URL and be neither an
            // application list nor hidden.
            return IsDocumentLibrary() && !string.IsNullOrWhiteSpace(DocumentTemplateUrl) &&
                   !IsApplicationList &&
                   !Hidden;
        }

        public bool IsRallaVik()
        {
            if(string.IsNullOrWhiteSpace(SchemaXml)) return false;

            // This applies the same mv-prefix or RallaVik-text rule as fields, but with a 5000 ms
            // regex timeout.
            var matchesPrameter = Regex.Matches(SchemaXml, "Name=\"mv", RegexOptions.None, TimeSpan.FromMilliseconds(5000)).Count > 0;
            var matchesSourceAttribute = Regex.Matches(SchemaXml, "RallaVik", RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(5000)).Count > 0;
            
            return (matchesPrameter || matchesSourceAttribute);
        }

        public string SchemaXml { get; private set; }

        /// <summary>
        /// The list's properties must already be loaded; ParentWebUrl is stored as RelativeSiteUrl.
        /// </summary>
        public CsomListBase(List list)
        {
            BaseTemplate = list.BaseTemplate;
            BaseType = list.BaseType;
            Description = list.Description;
            DocumentTemplateUrl = list.DocumentTemplateUrl;
            Hidden = list.Hidden;
            Id = list.Id;
            IsApplicationList = list.IsApplicationList;
            RelativeSiteUrl = list.ParentWebUrl;
            SchemaXml = list.SchemaXml;
            Title = list.Title;
        }
    }
}
