/*
 * Keeps only a CSOM user's login name.
 */
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.PnpCore.Domain.Csom
{
    public class CsomUser
    {
        public string LoginName { get; private set; }

        public CsomUser(User user)
        {
            LoginName = user.LoginName;
        }
    }
}
