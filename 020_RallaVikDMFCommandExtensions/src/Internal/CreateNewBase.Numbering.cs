using System;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.NewLibrary.Web;

namespace RallaVik.DMF.CommandExtensions.Internal
{
    public abstract partial class CreateNewBase
    {
        /// <summary>
        /// The numbering list's last item that holds a number, or null for a list without one.
        /// </summary>
        private Task<ListItem> GetLastItemFromNumberingListAsync(List numberingList, ClientContext context)
        {
            return new NumberingListHelper(context, NumberingListTitle, ItemNoFieldName).GetLastValidListItemAsync();
        }

        /// <summary>
        /// The next number padded with zeros to the width of the last one, e.g. "0041" gives "0042".
        /// </summary>
        private string GetFormattedNumberingListNumber(ListItem lastItem, int nextItemNumber)
        {
            int width = GetFieldStringValue(lastItem, ItemNoFieldName)?.Trim().Length ?? 0;
            return nextItemNumber.ToString().PadLeft(width, '0');
        }

        /// <summary>
        /// Where the number goes in the name, from the web's position formula: START (the default), END or NONE.
        /// </summary>
        private static string GetNumPosition(FieldCollection fields, string fieldName)
        {
            return GetFormulaValue(fields, fieldName)?.Trim().ToUpperInvariant() ?? "START";
        }

        /// <summary>
        /// Joins prefix, number and suffix and puts them before or after the name, or leaves the name alone (NONE).
        /// </summary>
        private static string FormatNameString(string nameBase, string prefix, string number, string suffix, string numPosition)
        {
            string formattedNumber = $"{prefix}{number}{suffix}";
            switch (numPosition)
            {
                case "END":
                    return $"{nameBase}{formattedNumber}";
                case "NONE":
                    return nameBase;
                default:
                    return $"{formattedNumber}{nameBase}";
            }
        }
    }
}
