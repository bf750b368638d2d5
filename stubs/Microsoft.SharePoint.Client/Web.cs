// Stand-in for Microsoft.SharePoint.Client.Web (SharePoint CSOM, not served here): a web of the in-memory farm.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace Microsoft.SharePoint.Client
{
    public class Web : ClientObject
    {
        private BasePermissions _effectiveBasePermissions;

        public Web(ClientRuntimeContext context) : base(context)
        {
            Lists = new ListCollection(context, this);
            Webs = new WebCollection(context, this);
            ContentTypes = new ContentTypeCollection(context);
            Fields = new FieldCollection(context);
            Navigation = new Navigation(context);
            AllProperties = new PropertyValues(context);
            RoleDefinitions = new RoleDefinitionCollection(context);
            RoleAssignments = new RoleAssignmentCollection(context);
            Features = new FeatureCollection(context);
            SiteUsers = new UserCollection(context);
        }

        internal static Web Create(ClientRuntimeContext context, Site site, Web parent, string url, string title, string webTemplateAndConfiguration, int language)
        {
            string[] template = (webTemplateAndConfiguration ?? "STS#0").Split('#');
            Web web = new Web(context)
            {
                Id = Guid.NewGuid(),
                Url = url,
                Title = title,
                Description = string.Empty,
                WebTemplate = template[0],
                Configuration = template.Length > 1 && short.TryParse(template[1], out short configuration) ? configuration : (short)0,
                Language = (uint)language,
                Site = site,
                ParentWeb = parent,
            };
            web.ServerRelativeUrl = new Uri(url).AbsolutePath.TrimEnd('/');
            if (web.ServerRelativeUrl.Length == 0)
            {
                web.ServerRelativeUrl = "/";
            }
            return web;
        }

        internal Site Site { get; set; }

        internal Web ParentWeb { get; set; }

        public Guid Id { get; internal set; }

        public string Title { get; set; }

        public string Description { get; set; }

        public string Url { get; internal set; }

        public string ServerRelativeUrl { get; internal set; }

        public ResourcePath ServerRelativePath => new ResourcePath(ServerRelativeUrl);

        public string WebTemplate { get; internal set; }

        public short Configuration { get; internal set; }

        public uint Language { get; internal set; }

        public IEnumerable<int> SupportedUILanguageIds => new[] { (int)Language };

        public bool CustomSiteActionsDisabled { get; set; }

        public bool HasUniqueRoleAssignments { get; internal set; }

        public Navigation Navigation { get; }

        public PropertyValues AllProperties { get; }

        public ListCollection Lists { get; }

        public WebCollection Webs { get; }

        /// <summary>The content types defined on this web.</summary>
        public ContentTypeCollection ContentTypes { get; }

        /// <summary>The site columns defined on this web.</summary>
        public FieldCollection Fields { get; }

        /// <summary>The content types of this web and of the webs above it.</summary>
        public ContentTypeCollection AvailableContentTypes
        {
            get
            {
                ContentTypeCollection available = new ContentTypeCollection(Context);
                for (Web web = this; web != null; web = web.ParentWeb)
                {
                    available.Items.AddRange(web.ContentTypes);
                }
                return available;
            }
        }

        /// <summary>The site columns of this web and of the webs above it.</summary>
        public FieldCollection AvailableFields
        {
            get
            {
                FieldCollection available = new FieldCollection(Context);
                for (Web web = this; web != null; web = web.ParentWeb)
                {
                    available.Items.AddRange(web.Fields);
                }
                return available;
            }
        }

        public RoleDefinitionCollection RoleDefinitions { get; }

        public RoleAssignmentCollection RoleAssignments { get; }

        public FeatureCollection Features { get; }

        public UserCollection SiteUsers { get; }

        public BasePermissions EffectiveBasePermissions
        {
            get => _effectiveBasePermissions ?? InMemoryFarm.CurrentUserPermissions;
            internal set => _effectiveBasePermissions = value;
        }

        public User CurrentUser => EnsureUser(InMemoryFarm.CurrentUserLoginName);

        /// <summary>Returns the user with the login name, adding it to the web's users when it is new.</summary>
        public User EnsureUser(string logonName)
        {
            if (string.IsNullOrWhiteSpace(logonName))
            {
                InMemoryFarm.Fail("The specified user could not be found.");
                return new User(Context) { Missing = true };
            }
            Web root = Site?.RootWeb ?? this;
            User user = root.SiteUsers.FirstOrDefault(u => u.LoginName.Equals(logonName, StringComparison.OrdinalIgnoreCase));
            if (user == null)
            {
                user = root.SiteUsers.AddItem(new User(Context) { Id = root.SiteUsers.Count + 1, LoginName = logonName, Title = logonName });
            }
            return user;
        }

        public Folder GetFolderByServerRelativeUrl(string serverRelativeUrl)
        {
            string wanted = serverRelativeUrl.StartsWith("/") ? serverRelativeUrl : ServerRelativeUrl.TrimEnd('/') + "/" + serverRelativeUrl;
            Folder folder = Lists.SelectMany(l => l.RootFolder.AllFolders()).FirstOrDefault(f => f.ServerRelativeUrl.Equals(wanted.TrimEnd('/'), StringComparison.OrdinalIgnoreCase));
            if (folder == null)
            {
                InMemoryFarm.Fail("File Not Found.", "System.IO.FileNotFoundException");
                return new Folder(Context) { Missing = true, Name = wanted.Substring(wanted.LastIndexOf('/') + 1), ServerRelativeUrl = wanted };
            }
            return folder;
        }

        public Folder GetFolderByServerRelativePath(ResourcePath serverRelativePath) => GetFolderByServerRelativeUrl(serverRelativePath.DecodedUrl);

        public File GetFileByServerRelativePath(ResourcePath serverRelativePath) => FileAt(serverRelativePath.DecodedUrl);

        /// <summary>As SharePoint takes it: %-escapes in the URL are decoded (a name holding % or # needs the path form); a full URL
        /// names the file at its path, a version's URL (&lt;web&gt;/_vti_history/&lt;version id&gt;/&lt;file below the web&gt;) the file the version belongs to.</summary>
        public File GetFileByServerRelativeUrl(string serverRelativeUrl)
        {
            string url = Regex.Replace(serverRelativeUrl, "/_vti_history/[0-9]+/", "/");
            return url.Contains("://") ? GetFileByUrl(url) : FileAt(Uri.UnescapeDataString(url));
        }

        private File FileAt(string serverRelativeUrl)
        {
            string wanted = serverRelativeUrl.StartsWith("/") ? serverRelativeUrl : ServerRelativeUrl.TrimEnd('/') + "/" + serverRelativeUrl;
            // A missing file fails when it is loaded or used (File.Loaded), so that its Exists can be asked.
            return AllFiles().FirstOrDefault(f => f.ServerRelativeUrl.Equals(wanted, StringComparison.OrdinalIgnoreCase))
                ?? Site?.MissingFile(Context, wanted) ?? new File(Context) { Missing = true, Name = wanted.Substring(wanted.LastIndexOf('/') + 1), ServerRelativeUrl = wanted };
        }

        public File GetFileById(Guid uniqueId) => AllFiles().FirstOrDefault(f => f.UniqueId == uniqueId) ?? new File(Context) { Missing = true, ServerRelativeUrl = string.Empty };

        /// <summary>The file at an absolute or server-relative URL.</summary>
        public File GetFileByUrl(string fileUrl) => FileAt(Uri.TryCreate(fileUrl, UriKind.Absolute, out Uri uri) ? Uri.UnescapeDataString(uri.AbsolutePath) : fileUrl);

        /// <summary>The list whose root folder holds the (absolute or server-relative) URL.</summary>
        public List GetList(string strUrl)
        {
            string url = Uri.TryCreate(strUrl, UriKind.Absolute, out Uri uri) ? Uri.UnescapeDataString(uri.AbsolutePath) : strUrl;
            List list = Lists.FirstOrDefault(l => (url.TrimEnd('/') + "/").StartsWith(l.RootFolder.ServerRelativeUrl + "/", StringComparison.OrdinalIgnoreCase));
            if (list == null)
            {
                InMemoryFarm.Fail("List does not exist.", "System.IO.FileNotFoundException");
            }
            return list ?? new List(Context) { Missing = true };
        }

        public bool RecycleBinEnabled { get; set; } = true;

        public ClientResult<bool> DoesUserHavePermissions(BasePermissions permissionMask) => new ClientResult<bool>(EffectiveBasePermissions.HasAll(permissionMask));

        /// <summary>The farm holds no SharePoint groups.</summary>
        public GroupCollection SiteGroups => new GroupCollection(Context);

        /// <summary>The farm keeps no change log: no changes.</summary>
        public ChangeCollection GetChanges(ChangeQuery query) => query.NoChanges(Context);

        internal IEnumerable<File> AllFiles() => Lists.SelectMany(l => l.RootFolder.AllFolders()).SelectMany(f => f.Files);

        /// <summary>The list templates the farm's lists are made from (ListCollection.Add).</summary>
        public ListTemplateCollection ListTemplates
        {
            get
            {
                ListTemplateCollection templates = new ListTemplateCollection(Context);
                templates.AddItem(new ListTemplate(Context) { Name = "Document Library", InternalName = "doclib", ListTemplateTypeKind = 101, BaseType = BaseType.DocumentLibrary, FeatureId = new Guid("00bfea71-e717-4e80-aa17-d0c71b360101") });
                templates.AddItem(new ListTemplate(Context) { Name = "Custom List", InternalName = "custlist", ListTemplateTypeKind = 100, BaseType = BaseType.GenericList, FeatureId = new Guid("00bfea71-de22-43b2-a848-c05709900100") });
                return templates;
            }
        }

        public WebTemplateCollection GetAvailableWebTemplates(uint lcid, bool doIncludeCrossLanguage)
        {
            WebTemplateCollection templates = new WebTemplateCollection(Context);
            templates.AddItem(new WebTemplate(Context) { Name = "STS#3", Title = "Team site (no Office 365 group)", Lcid = lcid });
            templates.AddItem(new WebTemplate(Context) { Name = "STS#0", Title = "Team site (classic experience)", Lcid = lcid });
            return templates;
        }

        public void ResetRoleInheritance()
        {
            HasUniqueRoleAssignments = false;
            RoleAssignments.Items.Clear();
        }

        public void Update()
        {
        }

        public void DeleteObject()
        {
            ParentWeb?.Webs.Items.Remove(this);
        }

        internal IEnumerable<Web> AllWebs()
        {
            yield return this;
            foreach (Web web in Webs.SelectMany(w => w.AllWebs()))
            {
                yield return web;
            }
        }
    }
}
