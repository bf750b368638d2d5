using System;
using RallaVik.SharePoint.WebServices.Core.Copy;

namespace RallaVik.SharePoint.WebServices.Core
{
    public abstract class CopyService : mvSPwebService<Copy.Copy> 
    {
        #region Constructors
        /// <summary>
        /// Create instance of service with the service server address, leave it to detect the authentication mode.
        /// </summary>
        /// <param name="serverPath">The service root uri.</param>
        public CopyService(string serverPath)
            : base(serverPath)
        {
            // Relative to the server path given to the base constructor.
            this.serviceRelPath = "/_vti_bin/Copy.asmx";
        }

        /// <summary>
        /// Create instance of service with the service server address and authentication mode.
        /// </summary>
        /// <param name="serverPath">The service root uri.</param>
        /// <param name="isWebpath">Whether the service path is SharePoint subsite</param>
        public CopyService(string serverPath, bool isWebpath)
            : base(serverPath, isWebpath)
        {
            this.serviceRelPath = "/_vti_bin/Copy.asmx";
        }
        #endregion

        #region Properties
        /// <summary>
        /// Null when the base class holds a client of another type.
        /// </summary>
        private Copy.Copy copyService
        {
            get
            {
                return this.service as Copy.Copy;
            }
        }
        #endregion

        #region Method
        /// <summary>
        /// Copies a source document to one or more destination documents.
        /// </summary>
        /// <param name="SourceUrl">The URL of the source document.</param>
        /// <param name="DestinationUrls">An array of URLs of destination documents.</param>
        /// <param name="Fields">An array of field name arrays. The names of the source document's fields to be copied.</param>
        /// <param name="Stream">A byte stream of the file as returned by the GetItem method.</param>
        /// <param name="Results">An array of result structures. The result of each destination document copy.</param>
        /// <returns></returns>
        public uint CopyIntoItems(string SourceUrl, string[] DestinationUrls, FieldInformation[] Fields, byte[] Stream, out CopyResult[] Results)
        {
            CopyResult[] copyResults = null;
            // Out parameters cannot be captured by a lambda, so results go through locals and are
            // copied out after the call.
            var res = (uint)invokeWebMethod(() => { return copyService.CopyIntoItems(SourceUrl, DestinationUrls, Fields, Stream, out copyResults); });
            Results = copyResults;
            return res;
        }
        /// <summary>
        /// Copies a source document to one or more destination documents within the same server.
        /// </summary>
        /// <param name="SourceUrl">The URL of the source document.</param>
        /// <param name="DestinationUrls">An array of URLs of destination documents.</param>
        /// <param name="Results">An array of result structures. The result of each destination document copy.</param>
        /// <returns></returns>
        public uint CopyIntoItemsLocal(string SourceUrl, string[] DestinationUrls, out CopyResult[] Results)
        {
            CopyResult[] copyResults = null;
            var res = (uint)invokeWebMethod(() => { return copyService.CopyIntoItemsLocal(SourceUrl, DestinationUrls, out copyResults); });
            Results = copyResults;
            return res;
        }

        /// <summary>
        /// Fetches a file in byte stream form from the specified URL.
        /// </summary>
        /// <param name="Url">The URL of the file to be returned as a byte stream.</param>
        /// <param name="Fields">An array of field objects. The file's corresponding fields in the document library.</param>
        /// <param name="Stream">A byte stream of the file.</param>
        /// <returns></returns>
        public uint GetItem(string Url, out FieldInformation[] Fields, out byte[] Stream)
        {
            Byte[] itemStream = null;
            FieldInformation[] itemFields = null;
            // On a failed call the outs stay null, since the locals start as null.
            var res = (uint)invokeWebMethod(() => { return copyService.GetItem(Url, out itemFields, out itemStream); });
            Stream = itemStream;
            Fields = itemFields;
            return res;
        }
        #endregion
    }
}
