// Stand-in for Microsoft.SharePoint.Client.ViewCollection (SharePoint CSOM, not served here).
using System;
using System.Linq;

namespace Microsoft.SharePoint.Client
{
    public class ViewCollection : ClientObjectCollection<View>
    {
        private readonly List _list;

        public ViewCollection(ClientRuntimeContext context, List list) : base(context)
        {
            _list = list;
        }

        public View GetByTitle(string strTitle)
        {
            View view = Items.FirstOrDefault(v => v.Title.Equals(strTitle, StringComparison.OrdinalIgnoreCase));
            if (view == null)
            {
                InMemoryFarm.Fail("The specified view is invalid.");
                return new View(Context) { Missing = true, Title = strTitle };
            }
            return view;
        }

        public View Add(ViewCreationInformation parameters)
        {
            if (parameters.SetAsDefaultView)
            {
                foreach (View other in Items)
                {
                    other.DefaultView = false;
                }
            }
            View view = new View(Context)
            {
                Id = Guid.NewGuid(),
                Title = parameters.Title,
                ViewQuery = parameters.Query,
                RowLimit = parameters.RowLimit,
                Paged = parameters.Paged,
                DefaultView = parameters.SetAsDefaultView,
                ParentList = _list,
            };
            if (parameters.ViewFields != null)
            {
                foreach (string field in parameters.ViewFields)
                {
                    view.ViewFields.Add(field);
                }
            }
            return AddItem(view);
        }
    }
}
