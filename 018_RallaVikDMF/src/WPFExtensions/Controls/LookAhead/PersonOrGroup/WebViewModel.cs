using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml;
using RallaVik.DMF.ServiceProxy;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.WPFExtensions.Controls.LookAhead.PersonOrGroup
{
    /// <summary>Searches the users (and, if asked, the groups) of one SharePoint web.</summary>
    public class WebViewModel : PersonViewModelBase
    {
        private readonly string _webUrl;
        private readonly bool _includeGroups;

        public WebViewModel(string webUrl, bool allowMultipleSelection, bool includeGroups)
            : base(allowMultipleSelection)
        {
            _webUrl = webUrl;
            _includeGroups = includeGroups;
        }

        protected override Task<IEnumerable<miveRenPersonOrGroup>> FindAsync(string text) => Task.Run(() =>
        {
            XmlElement result = null;
            // Principal type 0 = users and groups, 1 = users only; group 0 = not limited to a group.
            ServiceClient.LocalServiceProxy.RunOnChannel(service =>
            {
                result = service.FindUsersByGroupId(_webUrl, 0, text, _includeGroups ? 0 : 1);
            });
            return (result?.ChildNodes.OfType<XmlElement>() ?? Enumerable.Empty<XmlElement>())
                .Select(node => new miveRenPersonOrGroup(node));
        });
    }
}
