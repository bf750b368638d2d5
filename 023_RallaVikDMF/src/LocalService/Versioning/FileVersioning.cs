/*
 * Builds the version history of a file addressed by server-relative path. One round trip loads the
 * file, its ModifiedBy user and its versions, with each version's CreatedBy. The current file
 * comes first, marked current and built from its own modified time, editor and label. One entry
 * per stored version follows, in the order the collection returns them. Both mappers turn a blank
 * check-in comment into null and build an absolute URL.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.ServiceTypes;
using RallaVik.SharePoint.WebServices.Core;
using System;
using File = Microsoft.SharePoint.Client.File;


namespace RallaVik.DMF.LocalService.Versioning
{
    internal static class FileVersioning
    {
        internal static async Task<IList<FileVersionInformation>> GetFileVersionsAsync(string webUrl, string fullFilePath)
        {
            using (var context = new miveRenClientContext(webUrl))
            {
                var file = context.Web.GetFileByServerRelativeUrl(fullFilePath);
                // CreatedBy is requested with the versions and ModifiedBy with the file, so the
                // mappers can read user titles without further requests.
                context.Load(file,
                        p => p.Versions.IncludeWithDefaultProperties(p2 => p2.CreatedBy),
                        p => p.ModifiedBy
                    );
                await context.ExecuteQueryAsync();

                // A file with no stored versions still yields a one-entry list holding the current
                // file.
                if (file.Versions.Count == 0)
                {
                    return new[] { FromFile(file) };
                }

                // Capacity counts the stored versions plus the current-file entry added first.
                var versions = new List<FileVersionInformation>(file.Versions.Count + 1);
                var currentVersion = FromFile(file);
                versions.Add(currentVersion);

                foreach (var fileVersion in file.Versions)
                {
                    versions.Add(FromFileVersion(fileVersion));
                }

                return versions;
            }
        }

        private static FileVersionInformation FromFileVersion(FileVersion fileVersion)
        {
            return new FileVersionInformation
            {
                CheckInComment = !string.IsNullOrWhiteSpace(fileVersion.CheckInComment) ? fileVersion.CheckInComment : null,
                CreatedUtc = fileVersion.Created,
                CreatedBy = fileVersion.CreatedBy.ServerObjectIsNull == false && fileVersion.IsObjectPropertyInstantiated("CreatedBy") && fileVersion.CreatedBy.ServerObjectIsNull == false ? fileVersion.CreatedBy.Title : "",
                IsCurrentVersion = fileVersion.IsCurrentVersion,
                Url = fileVersion.Context.Url.TrimEnd('/') + "/" + fileVersion.Url.Trim('/'),
                VersionLabel = fileVersion.VersionLabel,
            };
        }

        private static FileVersionInformation FromFile(File file)
        {
            return new FileVersionInformation
            {
                CheckInComment = !string.IsNullOrWhiteSpace(file.CheckInComment) ? file.CheckInComment : null,
                CreatedUtc = file.TimeLastModified,
                CreatedBy = file.ModifiedBy.Title,
                IsCurrentVersion = true,
                Url = new Uri(file.Context.Url).GetComponents(UriComponents.SchemeAndServer, UriFormat.SafeUnescaped).TrimEnd('/') + "/" + file.ServerRelativeUrl.Trim('/'),
                VersionLabel = file.UIVersionLabel,
            };
        }
    }
}
