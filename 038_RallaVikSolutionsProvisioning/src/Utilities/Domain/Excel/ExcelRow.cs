/*
 * One spreadsheet row with a fixed index and a cell list that starts empty. It offers a
 * case-insensitive cell lookup by value and a flattening of cell values.
 */
using System.Collections.Generic;
using System.Linq;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain.Excel
{
    public class ExcelRow
    {
        public int Index { get; private set; }
        public List<ExcelCell> Cells { get; set; }

        public ExcelRow(int index)
        {
            this.Index = index;

            this.Cells = new List<ExcelCell>();
        }

        /// <summary>
        /// Picks the first cell whose value matches ignoring case, so "url" finds a cell holding
        /// "URL". Earlier cells win when values repeat.
        /// </summary>
        public bool TryGetCellByValue(string value, out ExcelCell cell)
        {
            cell = this.Cells.FirstOrDefault(c => c.Value.Equals(value, System.StringComparison.OrdinalIgnoreCase));

            return cell != null;
        }

        /// <summary>
        /// Values come out in the same order as Cells.
        /// </summary>
        public string[] GetCellValuesArray()
        {
            return this.Cells.Select(c => c.Value).ToArray();
        }
    }
}
