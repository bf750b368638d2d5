using System;

using DMFFileInfoRetriever2 = DMFUtilities.DMFFileInfoRetriever;

using RallaVik.DMF.Interop.Types;

namespace RallaVik.DMF.Interop
{
    /// <summary>
    /// Retrieves file operations such as version information.
    /// </summary>
    public class DMFFileInfoRetriever : ProxyObject
    {
        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.DMFFileInfoRetriever class.
        /// </summary>
        public DMFFileInfoRetriever() : base(new DMFFileInfoRetriever2(null, string.Empty))
        {
               
        }

        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.DMFFileInfoRetriever class.
        /// </summary>
        /// <param name="serverpath">The Uri to use.</param>
        public DMFFileInfoRetriever(Uri serverpath) : base(new DMFFileInfoRetriever2(DMFUtilities.ServerCollection.Current[serverpath.GetLeftPart(UriPartial.Authority)], string.Empty))
        {
        }

        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.DMFFileInfoRetriever class.
        /// </summary>
        /// <param name="server">The RallaVik.DMF.Interop.Types.Server to use.</param>
        public DMFFileInfoRetriever(Server server) : base(new DMFFileInfoRetriever2(server.Object, string.Empty))
        {
        }

        /// <summary>
        /// Gets the internal object.
        /// </summary>
        /// <value>The internal object.</value>
        protected DMFFileInfoRetriever2 Object { get { return Unwrap<DMFFileInfoRetriever2>(); } }

        /// <summary>
        /// Returns the version history for a file at the specified location.
        /// </summary>
        /// <param name="filePath">The Uri to use.</param>
        /// <returns>A RallaVik.DMF.Interop.Types.miveRenFileVersions object containing the 
        /// version information.</returns>
        [Obsolete("In order to ensure versions are retrieved in all scenarios you should use the method that takes id for the list and file.")]
        public miveRenFileVersions GetFileVersions(Uri filePath)
        {
            return WrapObject<miveRenFileVersions>(Object.getFileVersions(filePath, string.Empty, string.Empty));
        }

        /// <summary>
        /// Returns the version history for a file at the specified location.
        /// </summary>
        /// <param name="filePath">The Uri to use.</param>
        /// <param name="listid">The id of the list.</param>
        /// <param name="fileuniqueid">The id of the file.</param>
        /// <returns>A RallaVik.DMF.Interop.Types.miveRenFileVersions object containing the 
        /// version information.</returns>
        public miveRenFileVersions GetFileVersions(Uri filePath, string listid, string fileuniqueid)
        {
            return WrapObject<miveRenFileVersions>(Object.getFileVersions(filePath, listid, fileuniqueid));
        }
    }
}
