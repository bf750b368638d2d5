/*
 * Read-only identity of a list item: its numeric id and its content type name and id.
 */
using System;

namespace RallaVik.DMF.Interop.Types
{
    public interface ImvSpListItem
    {
        String ContentType { get; }
        String ContentTypeId { get; }
        int Id { get; }
    }
}
