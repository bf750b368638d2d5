/*
 * Declares a COM-visible provider that takes a list of IOutlookData items and returns the
 * suggested locations as one string.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.PEF
{
    [ComVisible(true)]
    [Guid("EF4D19EA-B0BF-4C73-B9C1-B1C9BD0000BD")]
    public interface ISuggestedLocationProvider
    {
        string GetSuggestedLocations(IList<IOutlookData> items);
    }
}
