/*
 * Immutable snapshot of a CSOM web's id, texts, template, language and a URL supplied by the
 * caller; the web's properties must already be loaded.
 */
using System;
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.PnpCore.Domain.Csom
{
    public class CsomWeb
    {
        public Guid Id { get; private set; }
        public string Description { get; private set; }
        public string Title { get; private set; }
        public string ServerRelativeUrl { get; private set; }
        public string WebTemplateName { get; private set; }
        public string WebTemplateNameAndConfigurationId { get; private set; }
        public uint LanguageId { get; private set; }
        public string Url { get; private set; }

        public CsomWeb(Web web, string url)
        {
            Id = web.Id;
            Description = web.Description;
            Title = web.Title;
            ServerRelativeUrl = web.ServerRelativeUrl;
            WebTemplateName = web.WebTemplate;
            // The template name and configuration are joined with '#', so template "STS" with
            // configuration 0 becomes "STS#0".
            WebTemplateNameAndConfigurationId = $"{web.WebTemplate}#{web.Configuration}";
            LanguageId = web.Language;
            Url = url;
        }
    }
}
