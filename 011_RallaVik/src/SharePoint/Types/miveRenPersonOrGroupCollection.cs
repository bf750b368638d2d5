using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace RallaVik.SharePoint.Types
{
    public class miveRenPersonOrGroupCollection : List<miveRenPersonOrGroup>
    {
        public miveRenPersonOrGroupCollection(XmlNode n)
        {
            SetUsers(n);
        }

        private void SetUsers(XmlNode node)
        {
            Clear();
            // "//User" searches the whole document containing the node, not just its subtree.
            var users = node?.SelectNodes("//User");
            if (users == null)
            {
                return;
            }

            foreach (XmlNode u in users)
            {
                AddUser(u);
            }
        }

        /// <summary>
        /// Users without a login name are always added, so they are never de-duplicated.
        /// </summary>
        private void AddUser(XmlNode node)
        {
            if (node == null)
            {
                return;
            }

            var newUser = new miveRenPersonOrGroup(node);
            if (string.IsNullOrEmpty(newUser.LoginName))
            {
                Add(newUser);
                return;
            }

            // Suppose one user may return with different id from cross-site GetUserInfo,
            // however, each site should only has a distinct login name in collection.
            var existingUsers = GetExistingUsers(newUser.LoginName);
            if (existingUsers.Any())
            {
                return;
            }

            Add(new miveRenPersonOrGroup(node));
        }

        private IEnumerable<miveRenPersonOrGroup> GetExistingUsers(string loginName)
        {
            if (loginName.StartsWith("i:0#.w|"))
            {
                var adName = loginName.Substring(7);

                // To identify all instances of a user who has more than one identities in a search result.
                return this.Where(p => p.LoginName != null && (p.LoginName.ToLowerInvariant() == adName.ToLowerInvariant() || p.LoginName.ToLowerInvariant() == loginName.ToLowerInvariant()));
            }

            return this.Where(p => p.LoginName != null && (p.LoginName.ToLowerInvariant().EndsWith(loginName.ToLowerInvariant()) || p.LoginName.ToLowerInvariant() == loginName));
        }
    }
}
