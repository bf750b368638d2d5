/*
 * The request for IProvisioningClient.CreateTeam: option and package keys, a URL, a display name,
 * a mail nickname, a description, visibility as a string, mail and security flags, an ISpHubSite,
 * and arrays of owners and members.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("948DD8B3-CCEF-4703-9851-072E1FCB5784")]
    public interface ITmTeam
    {
        string OptionKey { get; set; }

        string PackageKey { get; set; }

        string Url { get; set; }

        string DisplayName { get; set; }

        string MailNickname { get; set; }

        string Description { get; set; }

        string Visibility { get; set; }

        bool MailEnabled { get; set; }

        bool SecurityEnabled { get; set; }

        ISpHubSite HubSite { get; set; }

        string[] Owners { get; set; }

        string[] Members { get; set; }
    }
}
