/*
 * One spreadsheet cell holding its index, reference and text value. All three are set only by the
 * constructor because the setters are private.
 */
namespace RallaVik.Solutions.Provisioning.Utilities.Domain.Excel
{
    public class ExcelCell
    {
        public int Index { get; private set; }
        public string Reference { get; private set; }
        public string Value { get; private set; }

        public ExcelCell(
            int index,
            string reference,
            string value)
        {
            this.Index = index;
            this.Reference = reference;
            this.Value = value;
        }
    }
}
