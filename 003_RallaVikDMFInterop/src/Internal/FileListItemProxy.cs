/*
 * Internal subclass that adds nothing to FileListItem and inherits all its behavior.
 */
using RallaVik.DMF.Types;

namespace RallaVik.DMF.Interop.Internal
{
  internal class FileListItemProxy : FileListItem
  {
  }
}
