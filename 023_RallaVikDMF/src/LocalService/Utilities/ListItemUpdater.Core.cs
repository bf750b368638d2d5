using System;
using System.Linq;
using System.Linq.Expressions;
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.LocalService.Utilities
{
    internal sealed partial class ListItemUpdater
    {
        /// <summary>The id of the list's content type with the name; null when the list has none of that name.</summary>
        private string GetContentTypeIdFromName(string contentTypeName)
        {
            if (string.IsNullOrWhiteSpace(contentTypeName)) return null;
            var contentTypes = List.ContentTypes;
            Context.Load(contentTypes, c => c.Include(ct => ct.Name, ct => ct.Id));
            Context.ExecuteQuery();
            return contentTypes.FirstOrDefault(ct => string.Equals(ct.Name, contentTypeName, StringComparison.OrdinalIgnoreCase))?.Id.StringValue;
        }

        /// <summary>The field properties the update reads.</summary>
        private static Expression<Func<FieldCollection, object>>[] GetUpdateItemFieldsExpressions() =>
            new Expression<Func<FieldCollection, object>>[]
            {
                fields => fields.Include(f => f.Id, f => f.InternalName, f => f.TypeAsString, f => f.SchemaXml)
            };
    }
}
