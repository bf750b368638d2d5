/*
 * Reads and writes a JSON array of favorite items through the file access of its base class,
 * passing along whether remote sync is enabled. A failed read is logged and yields an empty list,
 * while a failed write is logged and rethrown to the caller.
 */
namespace RallaVik.DMF.LocalService.Sync
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Text.Json;
    using System.Threading.Tasks;
    using DMFUtilities;

    internal sealed class FavoriteResource : FileResource
    {
        public FavoriteResource(string path, string localPath) 
            : base(path, localPath)
        {
        }

        /// <summary>
        /// A missing stream, a read failure or malformed JSON all give an empty sequence, so
        /// callers cannot tell a broken file from having no favorites.
        /// </summary>
        public async Task<IEnumerable<FavoriteItem>> GetFavoritesAsync(bool isRemoteSyncEnabled)
        {
            try
            {
                using (var fileStream = await this.GetFileStreamAsync(isRemoteSyncEnabled).ConfigureAwait(false))
                {
                    // When the base class hands back no stream, the result is an empty array
                    // rather than null.
                    if (fileStream is null)
                    {
                        return Array.Empty<FavoriteItem>();
                    }

                    // A file holding only the JSON literal null deserializes to null, and that
                    // null is returned as it is.
                    return await JsonSerializer.DeserializeAsync<FavoriteItem[]>(fileStream).ConfigureAwait(false);
                }
            }
            catch (Exception exception)
            {
                Trace.WriteError(exception);

                return Array.Empty<FavoriteItem>();
            }
        }

        public async Task UpdateFavoritesAsync(IEnumerable<FavoriteItem> favorites, bool isRemoteSyncEnabled)
        {
            try
            {
                using (var stream = new MemoryStream())
                {
                    // The whole list is serialized into memory first, so if serialization throws,
                    // UpdateFileAsync is never called and the file is left as it was.
                    await JsonSerializer.SerializeAsync(stream, favorites).ConfigureAwait(false);
                    await this.UpdateFileAsync(stream, isRemoteSyncEnabled).ConfigureAwait(false);
                }
            }
            catch (Exception exception)
            {
                Trace.WriteError(exception);

                throw;
            }
        }
    }
}
