/*
 * Holds a content type's name, id and template URL and classifies it from those strings: id
 * prefixes separate folders from document sets, and the template extension marks links, email
 * templates and valid document templates.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace RallaVik.SharePoint.Types.DocumentGeneration
{
    [Serializable]
    public class ContentTypeTemplate
    {
        private static readonly IEnumerable<string> s_validEmailExtensions = new List<string> { ".oft" };
        private static readonly IEnumerable<string> s_validDocumentExtensions = new List<string> { ".dotx", ".docx", ".xltx", ".xlsx", ".potx", ".pptx" };

        public string DisplayName { get; }
        public string ContentTypeId { get; }
        public string TemplateUrl { get; }

        public bool IsInFolderContentTypeOrder { get; set; }
        /// <summary>
        /// Both prefix tests ignore case; an id starting "0x0120D5" is a document set, so it is
        /// excluded here, while any other "0x0120" id is a folder.
        /// </summary>
        public bool IsFolder => ContentTypeId != null && ContentTypeId.StartsWith("0X0120", StringComparison.OrdinalIgnoreCase) && !IsDocumentSet;
        public bool IsDocumentSet => ContentTypeId != null && ContentTypeId.StartsWith("0X0120D5", StringComparison.OrdinalIgnoreCase);
        public bool IsLink => TemplateUrl != null && TemplateUrl.EndsWith(".url");
        public bool IsVisible => IsFolder || IsInFolderContentTypeOrder;
        public bool IsEmail => !string.IsNullOrEmpty(TemplateUrl) && s_validEmailExtensions.Contains(Path.GetExtension(TemplateUrl));

        public ContentTypeTemplate(string name, string id, string templateUrl)
        {
            DisplayName = name;
            ContentTypeId = id;
            TemplateUrl = templateUrl;
        }

        /// <summary>
        /// Checks if the template is associated with a valid document template
        /// </summary>
        public bool HasValidDocumentTemplate()
        {
            if (string.IsNullOrEmpty(TemplateUrl))
                return false;

            var extension = Path.GetExtension(TemplateUrl);
            // Extensions compare exactly, dot included: "t.docx" and "t.oft" pass, "t.DOCX" and
            // "t.doc" fail, and a URL with no extension fails.
            return (!string.IsNullOrEmpty(extension) && (s_validDocumentExtensions.Contains(extension) || s_validEmailExtensions.Contains(extension)));
        }
    }
}
