/*
 * Outcome of a discrepancy check, including whether detected discrepancies expose a UI option.
 */
namespace RallaVik.DMF.PnpCore.Domain.Discrepancy
{
    public enum DiscrepancyResultType
    {
        Not_Applicable = 1,
        No_Discrepancies = 2,

        Discrepancies_Detected_Exclude_UI_Option = 3,
        Discrepancies_Detected_Include_UI_Option = 4,
        Empty_Library = 5
    }
}
