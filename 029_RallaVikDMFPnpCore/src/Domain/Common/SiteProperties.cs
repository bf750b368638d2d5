/*
 * Upper-case property keys for sites, usable directly as lookup keys in the upper-cased
 * BundleProperties dictionary.
 */
namespace RallaVik.DMF.PnpCore.Domain.Common
{
  public struct SiteProperties
  {
    public const string BaseSiteTemplate = "SITE_BASESITETEMPLATE";
    public const string Description = "SITE_DESCRIPTION";
    public const string Title = "SITE_TITLE";
    public const string UrlSegmentName = "SITE_URLSEGMENTNAME";
  }
}
