using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.DMF.PnpCore.CrossAppDomains.Operations
{
    /// <summary>
    /// Encapsulates the action of checking a local licence key pair.
    /// </summary>
    internal class CheckLocalLicenceOperation : LicenceOperationBase
    {
        /// <summary>
        /// Folder searched for the local licence key pair; also shown in the no-licence message.
        /// </summary>
        protected readonly string _clientLicenceDirectory;

        protected override string NoLicenceMessage =>
            $"Unable find a local license in '{this._clientLicenceDirectory}'. The SharePoint server '{_webAppUrl}' you are trying to provision against is not licensed for RallaVik Provisioner. Please contact RallaVik for support.";

        /// <summary>
        /// Initialises the remote app domain operation to use for checking local licences.
        /// </summary>
        public CheckLocalLicenceOperation(IClientContextFactory factory, string webApplicationUrl, string clientLicenceDirectory, string licenceCheckAssemblyDirectory, string[] assemblyResolveDirectories)
            : base(factory, webApplicationUrl, licenceCheckAssemblyDirectory, assemblyResolveDirectories)
        {
            this._clientLicenceDirectory = clientLicenceDirectory;
        }

        public ILicenceCheckResult Execute()
        {
            // "GetLocalLicence" is the member name BaseExecute invokes with the client licence
            // folder.
            return base.BaseExecute(this._clientLicenceDirectory, "GetLocalLicence");
        }
    }
}
