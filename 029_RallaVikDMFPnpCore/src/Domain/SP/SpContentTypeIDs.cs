/*
 * Content type ID strings where each child ID starts with its parent's, e.g. Document 0x0101
 * extends Item 0x01.
 */
namespace RallaVik.DMF.PnpCore.Domain.SP
{
  public struct SpContentTypeIDs
  {
    #region Properties
    public const string System = "0x";
    public const string Item = "0x01";
    public const string Document = "0x0101";
    public const string Folder = "0x0120";
    public const string RootOfList = "0x012001";
    public const string DocumentSet = "0x0120D520";
    #endregion Properties


  }
}
