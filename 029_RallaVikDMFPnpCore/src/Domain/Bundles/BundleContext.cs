/*
 * Adds a bundle key and package parameters to the shared BaseContext and passes every other
 * argument unchanged to the base constructor. Load fills this context with the PackageProcessing
 * master data, read from the built-in and custom file paths held by the base class.
 */
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Data;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Interfaces;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Bundles
{
  public class BundleContext : BaseContext
  {
    /// <summary>
    /// Readonly field, set once in the constructor.
    /// </summary>
    public readonly string BundleKey;
    public PackageParameters Parameters { get; private set; }

    public BundleContext(bool standalone, string standaloneLicenceDirectory, string hostApplication_Name, string hostApplication_Version, string pnp_Version, string bundleKey, SpItem spItem, PackageParameters parameters, FilePathData builtIn_FilePathData, FilePathData custom_FilePathData, string diagnosticsDirectory,  IClientContextFactory clientContextFactory, IHttpClientFactory httpClientFactory) : base(standalone, standaloneLicenceDirectory, hostApplication_Name, hostApplication_Version, pnp_Version, spItem, builtIn_FilePathData, custom_FilePathData, diagnosticsDirectory,  clientContextFactory, httpClientFactory)
    {
      BundleKey = bundleKey;
      Parameters = parameters;
    }

    public void Load()
    {
      // Passes this context so the helper can store the loaded master data on it.
      XmlDataHelper.LoadMasterData(MasterDataType.PackageProcessing, BuiltIn_FilePathData, Custom_FilePathData, this);
      
    }
  }

}
