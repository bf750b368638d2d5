using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.FileOperations
{
    /// <summary>The uploader an Office add-in uses to send a document it saved locally back to its library ("bounce").</summary>
    public class OfficeBounceFileUploader : ListFileUploader
    {
        public OfficeBounceFileUploader(string listPath, string listTitle, Server server) : base(listPath, listTitle, server)
        {
            IsBounceFile = true;
        }
    }
}
