/*
 * Upper-case property keys for lists, usable directly as lookup keys in the upper-cased
 * BundleProperties dictionary.
 */
namespace RallaVik.DMF.PnpCore.Domain.Common
{
  public struct SiteListProperties
  {
    public const string Description = "LIST_DESCRIPTION";
    public const string TemplateType = "LIST_TEMPLATE_TYPE";
    public const string Title = "LIST_TITLE";
    public const string UrlSegmentName = "LIST_URL_SEGMENT_NAME";
  }
}
