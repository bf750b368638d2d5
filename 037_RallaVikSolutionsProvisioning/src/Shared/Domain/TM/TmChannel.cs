/*
 * Teams channel creation operation, tagged CreateChannel, that also works out the channel's folder
 * URL inside the team site's Shared Documents library.
 */
using System.Text.RegularExpressions;
using static System.FormattableString;

namespace RallaVik.Solutions.Provisioning.Shared.Domain.TM { 
    public class TmChannel : SP.SpObject {
        public string? DisplayName { get; set; }
        public string? Description { get; set; }

        public string DerivedFolderUrl { get; }

        public string DerivedFolderServerRelativeUrl(string? webApplicationUrl) {
            return Regex.Replace(DerivedFolderUrl, webApplicationUrl.TrimEnd('/'), string.Empty, RegexOptions.IgnoreCase, System.TimeSpan.FromMilliseconds(500));
        }

        public TmChannel(string? displayName, string? description, string? packageKey, string? optionKey, string? url) : base(Catalogue.OperationType.CreateChannel, packageKey, optionKey, url) {
            DisplayName = displayName;
            Description = description;
            // Fixed once in the constructor, so later changes to Url or DisplayName do not update
            // it. A null Url yields just /Shared Documents/<name>.
            DerivedFolderUrl = Url?.TrimEnd('/') + $"/Shared Documents/{DisplayName}";
        }

        public TmChannel(Interfaces.ITmChannel channel) : this(channel.DisplayName, channel.Description, channel.PackageKey, channel.OptionKey, channel.Url) {
            Description = channel.Description;
            DisplayName = channel.DisplayName;
        }
    }

}
