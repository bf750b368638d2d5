// Stand-in for Microsoft.SharePoint.Client.User (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class User : ClientObject
    {
        public User(ClientRuntimeContext context) : base(context)
        {
        }

        public int Id { get; internal set; }

        public string LoginName { get; internal set; }

        public string Title { get; set; }

        public string Email { get; set; }

        public bool IsSiteAdmin { get; set; }

        private AlertCollection _alerts;

        public AlertCollection Alerts => _alerts ?? (_alerts = new AlertCollection(Context));

        public void Update()
        {
        }
    }
}
