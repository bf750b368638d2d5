/*
 * Root node returned by Bundle.Get_Content; adds nothing to its base.
 */
namespace RallaVik.DMF.PnpCore.Domain.Bundles
{
  public class Bundle_Content : Bundle_BaseEntity
  {
  }
}
