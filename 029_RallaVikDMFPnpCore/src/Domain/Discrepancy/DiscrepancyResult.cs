/*
 * Classifies the outcome of a discrepancy check and answers from that class whether the UI option
 * may be offered and whether discrepancies were found.
 */
using RallaVik.DMF.PnpCore.Domain.Catalogue;

namespace RallaVik.DMF.PnpCore.Domain.Discrepancy
{
    public class DiscrepancyResult
    {
        public PackageOption PackageOption { get; private set; }
        public DiscrepancyResultType ResultType { get; private set; }
        public DiscrepancyReport DiscrepancyReport { get; private set; }

        /// <summary>
        /// For example, Discrepancies_Detected_Exclude_UI_Option gives false here, true from
        /// DiscrepanciesDetected and false from CandidateForBackwardCompatibility.
        /// </summary>
        public bool IncludeUIOption()
        {
            if (ResultType == DiscrepancyResultType.No_Discrepancies
                || ResultType == DiscrepancyResultType.Empty_Library
                || ResultType == DiscrepancyResultType.Discrepancies_Detected_Include_UI_Option)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        public bool DiscrepanciesDetected()
        {
            if (ResultType == DiscrepancyResultType.Discrepancies_Detected_Include_UI_Option
                || ResultType == DiscrepancyResultType.Discrepancies_Detected_Exclude_UI_Option)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        public bool CandidateForBackwardCompatibility()
        {
            //For Backward compatibility we do not exclude the Discrepancy UI option, we only exclude it
            // if our new discrepancy detection logic deems it inappropriate
            return (ResultType == DiscrepancyResultType.Discrepancies_Detected_Include_UI_Option);
        }

        /// <summary>
        /// This constructor leaves PackageOption and DiscrepancyReport null, and it is the only way
        /// to get Empty_Library or Discrepancies_Detected_Exclude_UI_Option.
        /// </summary>
        public DiscrepancyResult(DiscrepancyResultType resultType)
        {
            ResultType = resultType;
        }

        /// <summary>
        /// Built from a report, the type is only ever Include_UI_Option or No_Discrepancies, so a
        /// found discrepancy still allows the UI option.
        /// </summary>
        public DiscrepancyResult(PackageOption packageOption, DiscrepancyReport discrepancyReport)
        {
            PackageOption = packageOption;
            DiscrepancyReport = discrepancyReport;

            if (discrepancyReport.Contains_Discrepancies())
            {
                ResultType = DiscrepancyResultType.Discrepancies_Detected_Include_UI_Option;
            }
            else
            {
                ResultType = DiscrepancyResultType.No_Discrepancies;
            }
        }
    }
}
