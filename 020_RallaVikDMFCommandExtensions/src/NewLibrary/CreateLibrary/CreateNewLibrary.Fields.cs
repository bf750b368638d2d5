using System;
using System.Linq;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.CommandExtensions.NewLibrary.Configurations;
using RallaVik.DMF.Interop;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.CreateLibrary
{
    internal partial class CreateNewLibrary
    {
        /// <summary>
        /// Applies the list instance's field references (display name, hidden, required) to the library's fields;
        /// a field the library lacks is logged and skipped.
        /// </summary>
        private static void UpdateLibraryFields(ClientContext context, List list, ListInstance listInstance)
        {
            context.Load(list, l => l.Fields);
            context.ExecuteQuery();
            foreach (var fieldRef in listInstance.FieldRefs)
            {
                var field = list.Fields.FirstOrDefault(f => f.InternalName.Equals(fieldRef.Name, StringComparison.OrdinalIgnoreCase));
                if (field == null)
                {
                    Logging.LogError($"The library has no field named '{fieldRef.Name}'.");
                    continue;
                }

                if (!string.IsNullOrWhiteSpace(fieldRef.DisplayName))
                {
                    field.Title = fieldRef.DisplayName;
                }

                field.Hidden = fieldRef.Hidden;
                field.Required = fieldRef.Required;
                field.Update();
            }

            context.ExecuteQuery();
        }
    }
}
