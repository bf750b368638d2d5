using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.WPFExtensions.Models;
using System;

namespace RallaVik.DMF.Interop
{
    /// <summary>
    /// Holds no resources. Dispose only sets Disposed, and UpdateFavorites does not check it.
    /// </summary>
    public class FavoritesManager : IDisposable
    {
        /// <summary>
        /// Gets a value indicating whether this <see cref="FavoritesManager"/> is disposed.
        /// </summary>
        /// <value>
        ///   <c>true</c> if disposed; otherwise, <c>false</c>.
        /// </value>
        public bool Disposed { get; private set; }

        public FavoritesManager()
        {
        }

        /// <summary>
        /// Updates the document management favorites to match the specified <see cref="IDMFTreeViewItem"/>.
        /// </summary>
        /// <param name="favoritesRoot">A <see cref="IDMFTreeViewItem"/> representing the document management favorites.</param>
        public void UpdateFavorites(IDMFTreeViewItem favoritesRoot)
        {
            // Only FavouriteRootVM is accepted because the local service takes that concrete type.
            // A null argument also fails the is test, so it throws ArgumentException.
            if(!(favoritesRoot is FavouriteRootVM))
            {
                throw new ArgumentException("IDMFTreeViewItem is not a FavouriteRootVM.", nameof(favoritesRoot));
            }

            // The update is sent before the publish, so the publish announces the stored
            // favourites. These are two separate channel calls.
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => proxy.UpdateFavorites((FavouriteRootVM)favoritesRoot, true));
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => proxy.OnPublishFavouriteUpdates());
        }

        #region IDisposable Members

        /// <summary>
        /// Performs application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
        }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources.
        /// </summary>
        /// <param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
        protected virtual void Dispose(bool disposing)
        {
            Disposed = true;
        }

        #endregion
    }
}
