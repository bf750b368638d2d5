/*
 * Holds the property key for a site collection's base site template.
 */
namespace RallaVik.DMF.PnpCore.Domain.Common
{
  public struct SiteCollectionProperties
  {
    public const string BaseSiteTemplate = "SITECOLLECTION_BASESITETEMPLATE";
  }
}
