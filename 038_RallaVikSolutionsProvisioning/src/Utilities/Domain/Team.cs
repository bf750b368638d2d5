/*
 * Describes a team for OperationHelper.CreateTeam, which strips spaces from MailNickname, defaults
 * MailEnabled to true and SecurityEnabled to false, and splits Owners and Members from semicolon
 * lists into arrays that are never null.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain
{
    public class Team : ITmTeam
    {
        public string OptionKey { get; set; }
        public string PackageKey { get; set; }
        public string Url { get; set; }

        public string DisplayName { get; set; }
        public string MailNickname { get; set; }
        public string Description { get; set; }
        public string Visibility { get; set; }
        public bool MailEnabled { get; set; }
        public bool SecurityEnabled { get; set; }

        public ISpHubSite HubSite { get; set; }

        public string[] Owners { get; set; }
        public string[] Members { get; set; }
    }
}
