/*
 * List category; DefaultDocumentLibrary, with value 1, is its only member.
 */
namespace RallaVik.DMF.PnpCore.Domain.SP
{
    public enum SpListCategory
    {
        DefaultDocumentLibrary = 1
    }
}
