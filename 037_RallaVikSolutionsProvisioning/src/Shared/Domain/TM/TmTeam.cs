/*
 * Teams team creation operation, tagged CreateTeam. It holds the team's names, visibility, mail
 * and security flags, owners, members and an optional hub site URL, plus helpers that read those
 * values.
 */
using static System.FormattableString;
namespace RallaVik.Solutions.Provisioning.Shared.Domain.TM { 
    public class TmTeam : SP.SpObject {
        public string? DisplayName { get; set; }
        public string? MailNickname { get; set; }
        public string? Description { get; set; }
        public string? Visibility { get; set; }
        /// <summary>
        /// True when Visibility contains Private anywhere, ignoring case; a null or blank
        /// visibility counts as not private.
        /// </summary>
        public bool IsPrivate() => string.IsNullOrWhiteSpace(Visibility) ? false : Visibility.IndexOf("Private", System.StringComparison.OrdinalIgnoreCase) >= 0;
        public bool MailEnabled { get; set; }
        public bool SecurityEnabled { get; set; }
        public string[] Owners { get; set; }
        public bool HasHubSiteUrl() => string.IsNullOrWhiteSpace(HubSiteUrl) == false;
        public string? HubSiteUrl { get; set; }
        public string[] Members { get; set; }

        public string DerivedSiteCollectionUrl {
            get => Url.TrimEnd('/') + $"/sites/{MailNickname.Replace(" ", string.Empty)}";
        }

        public TmTeam(string? packageKey, string? optionKey, string? url, string? displayName, string? mailNickname, string? description, string? visibility, bool mailEnabled, bool securityEnabled, string? hubSiteUrl, string[]? owners, string[]? members) : base(Catalogue.OperationType.CreateTeam, packageKey, optionKey, url) {
            DisplayName = displayName;
            MailNickname = mailNickname;
            // A null or blank description is replaced by a single space, so Description is never
            // null or empty right after construction.
            Description = string.IsNullOrWhiteSpace(description) ? " " : description;
            Visibility = visibility;
            MailEnabled = mailEnabled;
            SecurityEnabled = securityEnabled;
            HubSiteUrl = hubSiteUrl;
            // Null owner or member lists become empty arrays, so they can be iterated without null
            // checks.
            Owners = owners ?? System.Array.Empty<string>();
            Members = members ?? System.Array.Empty<string>();
        }

        /// <summary>
        /// Only the hub site's URL is taken from the interface; HubSiteUrl is null when the team
        /// has no hub site.
        /// </summary>
        public TmTeam(Interfaces.ITmTeam team) : this(team.PackageKey, team.OptionKey, team.Url, team.DisplayName, team.MailNickname, team.Description, team.Visibility, team.MailEnabled, team.SecurityEnabled, team.HubSite?.Url, team.Owners, team.Members) { }
    }
}
