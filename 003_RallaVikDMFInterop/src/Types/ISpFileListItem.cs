/*
 * Minimal identity of a file entry: its path and its Guid.
 */
using System;

namespace RallaVik.DMF.Interop.Types
{
    public interface ISpFileListItem
    {
        string Path { get; }
        Guid Id { get; }
    }
}
