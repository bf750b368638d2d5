// Stand-in for PnP.Framework (not served): authentication, the XML file-system template provider and the template model,
// holding the content types and list instances of a provisioning template (any PnP schema version).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Microsoft.SharePoint.Client;

namespace PnP.Framework
{
    public class AuthenticationManager
    {
        /// <summary>A context whose requests carry the access token as a bearer token.</summary>
        public ClientContext GetAccessTokenContext(string siteUrl, string accessToken)
        {
            var context = new ClientContext(siteUrl);
            context.ExecutingWebRequest += (sender, e) => e.WebRequestExecutor.RequestHeaders["Authorization"] = "Bearer " + accessToken;
            return context;
        }
    }
}

namespace PnP.Framework.Provisioning.Model
{
    public class ProvisioningTemplate
    {
        public List<ContentType> ContentTypes { get; } = new List<ContentType>();

        public List<ListInstance> Lists { get; } = new List<ListInstance>();
    }

    public class ContentType
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string Group { get; set; }
    }

    public class ListInstance
    {
        public string Title { get; set; }
        public string Url { get; set; }
        public string Description { get; set; }
        public int TemplateType { get; set; }
        public List<string> ContentTypeBindings { get; } = new List<string>();
    }
}

namespace PnP.Framework.Provisioning.Providers.Xml
{
    using PnP.Framework.Provisioning.Model;

    public class XMLFileSystemTemplateProvider
    {
        private readonly string _folder;

        public XMLFileSystemTemplateProvider(string connectionString, string container)
        {
            _folder = Path.Combine(connectionString, container ?? string.Empty);
        }

        /// <summary>Reads the first ProvisioningTemplate of the file: its content types and list instances.</summary>
        public ProvisioningTemplate GetTemplate(string uri)
        {
            XElement element = XDocument.Load(Path.Combine(_folder, uri)).Descendants().FirstOrDefault(e => e.Name.LocalName == "ProvisioningTemplate")
                ?? throw new InvalidDataException(uri + " holds no ProvisioningTemplate.");
            var template = new ProvisioningTemplate();
            foreach (XElement ct in element.Descendants().Where(e => e.Name.LocalName == "ContentType"))
            {
                template.ContentTypes.Add(new ContentType { Id = (string)ct.Attribute("ID"), Name = (string)ct.Attribute("Name"), Description = (string)ct.Attribute("Description"), Group = (string)ct.Attribute("Group") });
            }
            foreach (XElement list in element.Descendants().Where(e => e.Name.LocalName == "ListInstance"))
            {
                var instance = new ListInstance { Title = (string)list.Attribute("Title"), Url = (string)list.Attribute("Url"), Description = (string)list.Attribute("Description"), TemplateType = (int?)list.Attribute("TemplateType") ?? 100 };
                instance.ContentTypeBindings.AddRange(list.Descendants().Where(e => e.Name.LocalName == "ContentTypeBinding").Select(b => (string)b.Attribute("ContentTypeID")));
                template.Lists.Add(instance);
            }
            return template;
        }
    }
}

namespace PnP.Framework.Provisioning.ObjectHandlers
{
    public delegate void ProvisioningProgressDelegate(string message, int progress, int total);

    public class ProvisioningTemplateApplyingInformation
    {
        public ProvisioningProgressDelegate ProgressDelegate { get; set; }
    }
}
