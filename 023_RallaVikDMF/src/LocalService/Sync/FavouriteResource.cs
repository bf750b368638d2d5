/*
 * Reads and writes a list of FavouriteItem values as JSON through the base file resource: reading
 * deserializes the file stream into an array, and writing serializes the list into memory and
 * hands that stream to the base update.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Text.Json;

namespace RallaVik.DMF.LocalService.Sync
{
    internal sealed class FavouriteResource : FileResource
    {
        public FavouriteResource(string path, string localPath) 

            : base(path, localPath) { }

        public async Task<IEnumerable<FavouriteItem>> GetFavouritesAsync()
        {
            try
            {
                using (var stream = await this.GetFileStreamAsync().ConfigureAwait(false))
                {
                    // A JSON null in the file gives a null result here, not an empty sequence.
                    return await JsonSerializer.DeserializeAsync<FavouriteItem[]>(stream).ConfigureAwait(false);

                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                // Any read or parse failure is traced and turned into an empty sequence, so
                // callers cannot tell a broken file from having no favourites.
                return Array.Empty<FavouriteItem>();
            }
        }
        public async Task UpdateFavouritesAsync(IEnumerable<FavouriteItem> favourites)
        {
            try
            {
                using (var stream = new MemoryStream())
                {
                    // The whole payload is built in memory before the base update sees it.
                    await JsonSerializer.SerializeAsync(stream, favourites).ConfigureAwait(false);
                    await base.UpdateFileAsync(stream).ConfigureAwait(false);
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                // Unlike reading, write failures are traced and then rethrown, so callers learn
                // the update did not happen.
                throw;
            }
        }
    }

}
