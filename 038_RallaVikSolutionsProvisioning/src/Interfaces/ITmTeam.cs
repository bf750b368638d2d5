/*
 * COM-visible request to create a team. It carries keys and Url, display name, mail nickname,
 * description and visibility as strings, mail and security flags, a hub site, and owner and member
 * name arrays.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [Guid("948DD8B3-CCEF-4703-9851-072E1FCB5784")]
    [ComVisible(true)]
    public interface ITmTeam
    {
        string OptionKey { get; set; }
        string PackageKey { get; set; }

        string Url { get; set; }

        string DisplayName { get; set; }

        string MailNickname { get; set; }

        string Description { get; set; }

        string Visibility { get; set; }

        Boolean MailEnabled { get; set; }

        Boolean SecurityEnabled { get; set; }

        ISpHubSite HubSite { get; set; }

        String[] Owners { get; set; }

        String[] Members { get; set; }
    }
}
