using System.Collections.Generic;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.WPFExtensions.Search;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>
    /// A synced favourite search: the search mask's name on the server at Path and the values to
    /// put into its fields.
    /// </summary>
    [FileOpeningIsSupportedWhenTreeItemSelected]
    public class LiteFavoriteSearchVM : SlimTreeItemVM
    {
        public LiteFavoriteSearchVM()
        {
        }

        public LiteFavoriteSearchVM(string name, string path, string maskName, IDictionary<string, string> values)
        {
            Name = name;
            Path = path;
            MaskName = maskName;
            Values = values;
        }

        public string MaskName { get; set; }

        public IDictionary<string, string> Values { get; set; }

        public override bool HasChildren => false;

        protected override TreeItemVM CreateFullItem()
        {
            SearchMask mask = null;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => { mask = proxy.GetSearchMaskByName(Path, MaskName); });
            if (mask == null)
            {
                return null;
            }

            foreach (var control in mask.Controls ?? new List<ServiceTypes.ISearchControlDefinition>())
            {
                if (Values != null && Values.TryGetValue(control.Name, out var value))
                {
                    control.SetDefaultValue(value);
                }
            }

            return new SearchVM(mask, Name);
        }
    }
}
