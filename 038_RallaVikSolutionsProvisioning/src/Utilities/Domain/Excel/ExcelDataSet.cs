/*
 * Spreadsheet contents split into a header row and data rows. The constructor starts the data row
 * list empty, while HeaderRow stays null until assigned.
 */
using System.Collections.Generic;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain.Excel
{
    public class ExcelDataSet
    {
        public ExcelRow HeaderRow { get; set; }

        public List<ExcelRow> ExcelDataRows { get; set; }

        public ExcelDataSet()
        {
            this.ExcelDataRows = new List<ExcelRow>();
        }
    }
}
