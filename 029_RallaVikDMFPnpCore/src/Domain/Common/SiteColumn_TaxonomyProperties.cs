/*
 * Holds a single key name for a term-set setting on taxonomy site columns.
 */
namespace RallaVik.DMF.PnpCore.Domain.Common
{
  public struct SiteColumn_TaxonomyProperties
  {
    public const string TermSet_Open = "TermSet_Open";
  }
}
