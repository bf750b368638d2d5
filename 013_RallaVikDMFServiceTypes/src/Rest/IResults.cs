/*
 * Gives a result list under two property names, results and value.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.ServiceTypes.Rest
{
    public interface IResults<T>
    {
        List<T> results { get; set; }
        List<T> value { get; set; }
    }
}
