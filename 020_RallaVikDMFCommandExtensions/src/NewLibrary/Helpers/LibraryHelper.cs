/*
 * Checks that a library definition is usable before anything is sent to the site. It must carry a
 * list instance of the document library template, content type bindings and at least one view, and
 * every view's XML must parse. Each failure logs a reason and returns false, and the first bad
 * view stops the check.
 */
using RallaVik.DMF.CommandExtensions.NewLibrary.Configurations;
using System;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.Helpers
{
    internal static class LibraryHelper
    {
        internal static bool TryValidateXml(Library library, string selectedLibraryOptionName)
        {
            ListInstance listInstance = library.GetListInstance();

            if (listInstance == null)
            {
                Interop.Logging.LogError("List instance not supplied.");
                return false;
            }

            // 101 is the SharePoint document library template; any other list type is rejected.
            if (listInstance.TemplateType != 101)
            {
                Interop.Logging.LogError($"ListTemplateType of '{listInstance.TemplateType}' is not supported. Only Document Libraries '{101}' are supported.");
                return false;
            }

            if (listInstance.ContentTypeBindings?.Count < 1)
            {
                Interop.Logging.LogError("List instance XML contains no content type bindings.");
                return false;
            }

            if (listInstance.Views == null || listInstance.Views.Count < 1)
            {
                Interop.Logging.LogError("List instance XML contains no views for library '" + selectedLibraryOptionName + "'.");
                return false;
            }

            foreach (ListInstanceView listViewDefinition in listInstance.Views)
            {
                try
                {
                    // These calls are made only so that their parsing runs: the results are
                    // discarded, and any exception marks the view XML as invalid.
                    ListInstanceViewInner innerView = listViewDefinition.GetInnerViewProperties();
                    innerView.ViewFieldsToNameArray();
                    innerView.GetQueryUnstandarisedXml();
                    listViewDefinition.GetListViewUnstandardisedXml();

                    // A row limit is optional, but when one is present it must yield a value, or
                    // the whole definition is rejected.
                    if ((innerView.RowLimit != null) && !innerView.RowLimit.TryGetValue(out _))
                    {
                        return false;
                    }
                }
                catch (Exception ex)
                {
                    Interop.Logging.LogError($"Invalid view XML for list instance for library '{selectedLibraryOptionName}' and view '{listViewDefinition.DisplayName}'. {ex}");
                    return false;
                }
            }

            return true;
        }
    }
}
