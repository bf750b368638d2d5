/*
 * Gets or checks licences by building a licence check loader from the web application URL, client
 * context factory, licence, assembly, source and CSOM directories, making one call on it and
 * disposing it before returning. The two methods differ only in which licence directory they pass
 * and which loader method they call.
 */
using RallaVik.DMF.PnpCore.CrossAppDomains;
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.DMF.PnpCore
{
    public static class LicenceClient
    {
        public static ILicenceCheckResult GetAndCheckLicence(string webApplicationUrl, IClientContextFactory clientContextFactory, string standaloneLicenceDirectory, string licenceCheckAssemblyDirectory, string sourceFolderPath, string csomDirectory)
        {
            // The loader is created for each call and disposed by the using block once the result
            // is returned.
            using (var licenceCheckLoader = new LicenceCheckLoader(webApplicationUrl, clientContextFactory, standaloneLicenceDirectory, licenceCheckAssemblyDirectory, sourceFolderPath, csomDirectory))
            {
                return licenceCheckLoader.GetLicences();
            }
        }

        public static ILicenceCheckResult CheckLocalLicence(string webApplicationUrl, IClientContextFactory clientContextFactory, string clientLicenceDirectory, string licenceCheckAssemblyDirectory, string sourceFolderPath, string csomDirectory)
        {
            using (var licenceCheckLoader = new LicenceCheckLoader(webApplicationUrl, clientContextFactory, clientLicenceDirectory, licenceCheckAssemblyDirectory, sourceFolderPath, csomDirectory))
            {
                return licenceCheckLoader.CheckLocalLicence();
            }
        }
    }
}
