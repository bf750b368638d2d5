using RallaVik.DMF.CommandExtensions.Internal;
using Data = RallaVik.Solutions.Provisioning.Shared.Domain.Data;

namespace RallaVik.DMF.CommandExtensions.NewSiteCollection.ViewModel
{
    /// <summary>
    /// The align-accounts dialog's view model; the dialog only shows text and its buttons.
    /// </summary>
    public class AccountManagementViewModel : ViewModelBase
    {
    }

    /// <summary>
    /// A server the user signs in to, named in the align-accounts prompt.
    /// </summary>
    public class Server
    {
        public Server(string name)
        {
            Name = name;
        }

        public string Name { get; }
    }

    // The form's choice lists hold the provisioning library's (037) reference data types.
    public class Language : Data.Language
    {
        public Language(uint id, string description) : base(id, description)
        {
        }
    }

    public class SiteTemplate : Data.SiteTemplate
    {
        public SiteTemplate(string templateNameAndConfigurationID, string name, string description, bool enabled, int sortOrder)
            : base(templateNameAndConfigurationID, name, description, enabled, sortOrder)
        {
        }
    }

    public class Timezone : Data.Timezone
    {
        public Timezone(int id, string name) : base(id, name)
        {
        }
    }
}
