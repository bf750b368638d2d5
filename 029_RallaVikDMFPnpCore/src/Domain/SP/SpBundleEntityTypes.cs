/*
 * Element names that Bundle.Get_Content compares case-sensitively to choose which entity type to
 * build.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.PnpCore.Domain.SP
{
  public struct SpBundleEntityTypes
  {
    public const string WebApplication = "WebApplication";
    public const string SiteCollection = "SiteCollection";
    public const string Site = "Site";
    public const string List = "List";
  }
}
