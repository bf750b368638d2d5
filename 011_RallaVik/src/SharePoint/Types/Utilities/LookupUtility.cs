/*
 * Splits a ";#"-delimited lookup string into id/value pairs: "1;#Alpha;#2;#Beta" gives {1: Alpha,
 * 2: Beta}.
 */
using System.Collections.Generic;

namespace RallaVik.SharePoint.Types.Utilities
{
    public static class LookupUtility
    {
        public static IDictionary<int, string> ParseDelimitedLookupValue(string delimitedString)
        {
            IDictionary<int, string> retVal = new Dictionary<int, string>();

            if (string.IsNullOrEmpty(delimitedString))
            {
                return retVal;
            }

            string[] result = delimitedString.Split(new[] { ";#" }, System.StringSplitOptions.None);
            // Steps by two, so an unpaired last piece is ignored; a non-numeric id skips its pair,
            // and a repeated id keeps the later value.
            for (int i = 0; i < result.Length - 1; i += 2)
            {
                if (int.TryParse(result[i], out int val))
                {
                    retVal[val] = result[i + 1];
                }
            }
            return retVal;
        }
    }
}
