/*
 * Tells whether a command applies to an item or a tree.
 */
namespace RallaVik.DMF.Interop.Types
{
    public enum CommandCategory
    {
        Item,
        Tree
    }
}
