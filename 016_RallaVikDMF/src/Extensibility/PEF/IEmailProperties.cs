/*
 * Declares a contract that exposes an email's properties as string key-value pairs.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.Extensibility.PEF
{
    public interface IEmailProperties
    {
        IDictionary<string, string> Values { get; set; }
    }
}
