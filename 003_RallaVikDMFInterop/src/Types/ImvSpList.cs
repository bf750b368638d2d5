/*
 * Read-only identity of a list: its id, title, URL and web id.
 */
using System;

namespace RallaVik.DMF.Interop.Types
{
    public interface ImvSpList
    {
        Guid Id { get; }
        String Title { get; }
        String Url { get; }
        Guid WebId { get; }
    }
}
