/*
 * Builds the operation that, inside the licence-check AppDomain, runs the inherited BaseExecute
 * with the 'GetLicence' step name against the standalone licence directory.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.DMF.PnpCore.CrossAppDomains.Operations
{
    /// <summary>
    /// Encapsulates the action of getting licences.
    /// </summary>
    internal class GetLicencesOperation : LicenceOperationBase
    {
        protected readonly string _standaloneLicenceDirectory;

        /// <summary>
        /// The text used when no licence is found names the web application URL but, unlike the
        /// local check, not the directory.
        /// </summary>
        protected override string NoLicenceMessage =>
            $"Unable to retrieve or find a license. The SharePoint server '{_webAppUrl}' you are trying to provision against is not licensed for RallaVik Provisioner. Please contact RallaVik for support.";

        /// <summary>
        /// Initialises the remote app domain operation to use for retrieving licences.
        /// </summary>
        public GetLicencesOperation(
            IClientContextFactory factory,
            string webApplicationUrl, string standaloneLicenceDirectory,
            string licenceCheckAssemblyDirectory, string[] assemblyResolveDirectories)
            : base(factory, webApplicationUrl, licenceCheckAssemblyDirectory, assemblyResolveDirectories)
        {
            this._standaloneLicenceDirectory = standaloneLicenceDirectory;
        }

        /// <summary>
        /// LicenceCheckLoader.GetLicences calls this after hooking the resolver in the same domain
        /// and returns its result unchanged.
        /// </summary>
        public ILicenceCheckResult Execute()
        {
            return base.BaseExecute(this._standaloneLicenceDirectory, "GetLicence");
        }
    }
}
