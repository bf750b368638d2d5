/*
 * Accumulates discrepancy text line by line for one package option; GetReport puts a fixed header
 * in front, and Contains_Discrepancies counts any text at all, even a bare line break, as a
 * discrepancy.
 */
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using System.Text;

namespace RallaVik.DMF.PnpCore.Domain.Discrepancy
{
    public class DiscrepancyReport
    {
        private const string _divider = "------------------";
        public PackageOption PackageOption { get; private set; }
        
        private readonly StringBuilder discrepanciesBuilder;

        public DiscrepancyReport(PackageOption packageOption)
        {
            PackageOption = packageOption;
            discrepanciesBuilder = new StringBuilder();
        }

        public void AppendDividerLine()
        {
            discrepanciesBuilder.AppendLine(_divider);
        }

        public void Append(string text)
        {
            discrepanciesBuilder.Append(text);
        }

        public void AppendLine()
        {
            discrepanciesBuilder.AppendLine();
        }

        public void AppendLine(string text)
        {
            discrepanciesBuilder.AppendLine(text);
        }

        /// <summary>
        /// The header is added on every call, so an empty report still returns the header with
        /// nothing below it.
        /// </summary>
        public string GetReport()
        {
            StringBuilder finalBuilder = new StringBuilder();
            finalBuilder.AppendLine();
            finalBuilder.AppendLine("Discrepancy Detected");
            finalBuilder.AppendLine(_divider);
            finalBuilder.AppendLine("The following discrepancies exists");
            finalBuilder.AppendLine(_divider);
            finalBuilder.Append(discrepanciesBuilder.ToString());
            return finalBuilder.ToString();
        }

        public bool Contains_Discrepancies()
        {
            // Append of an empty string leaves the length at zero, while AppendLine() adds a
            // newline and makes this true.
            return (discrepanciesBuilder.Length > 0);
        }
    }
}
