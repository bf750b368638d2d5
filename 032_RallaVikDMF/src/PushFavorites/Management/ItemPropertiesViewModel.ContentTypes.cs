using System;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Interop;
using RallaVik.DMF.PushFavorites.Management.Model;

namespace RallaVik.DMF.PushFavorites.Management
{
    public partial class ItemPropertiesViewModel
    {
        private const string SubscriptionUrlFieldName = "mvSubscriptionUrl";
        private const string FavoriteTypeFieldName = "mvFavoriteType";

        /// <summary>
        /// Reads the Subscriptions list of the server's subscriptions web: its content types and their visible,
        /// editable fields. The subscription's URL and favourite type come from the selected tree item and are
        /// not shown.
        /// </summary>
        private static async Task<ContentTypeCollection> LoadContentTypesAsync(IServer server)
        {
            var item = NewSubscriptionCommand.SelectedTreeViewItem;
            string webUrl = GetSubscriptionsWebUrl(server).AbsoluteUri.TrimEnd('/');
            using (var context = await AuthenticationManager.GetAuthenticatedContextAsync(webUrl))
            {
                var list = context.Web.Lists.GetByTitle(SubscriptionsListTitle);
                context.Load(list, l => l.ContentTypesEnabled, l => l.Fields, l => l.ContentTypes);
                await context.ExecuteQueryAsync();

                var model = new List { ParentWebUrl = webUrl, ContentTypesEnabled = list.ContentTypesEnabled };
                Field ToField(Microsoft.SharePoint.Client.Field field)
                {
                    var result = new Field
                    {
                        Title = field.Title,
                        InternalName = field.InternalName,
                        Type = field.TypeAsString,
                        Required = field.Required,
                        Choices = XElement.Parse(field.SchemaXml).Descendants("CHOICE").Select(c => c.Value).ToList(),
                        ParentList = model
                    };
                    if (field.InternalName == SubscriptionUrlFieldName)
                    {
                        result.Value = item?.Path;
                        result.Hidden = true;
                    }
                    else if (field.InternalName == FavoriteTypeFieldName)
                    {
                        result.Value = GetFavoriteType(item?.BaseItemType);
                        result.Hidden = true;
                    }
                    return result;
                }

                bool IsEditable(Microsoft.SharePoint.Client.Field field) => !field.Hidden && !field.ReadOnlyField && field.InternalName != "ContentType";

                model.Fields = list.Fields.AsEnumerable().Where(IsEditable).Select(ToField).ToList();
                var contentTypes = list.ContentTypes.AsEnumerable()
                    .Where(ct => !ct.Hidden && !ct.StringId.StartsWith("0x0120", StringComparison.OrdinalIgnoreCase))
                    .Select(ct => new ContentType { Id = ct.StringId, Name = ct.Name, Fields = ct.Fields.AsEnumerable().Where(IsEditable).Select(ToField).ToList() });
                return new ContentTypeCollection(model, contentTypes);
            }
        }
    }
}
