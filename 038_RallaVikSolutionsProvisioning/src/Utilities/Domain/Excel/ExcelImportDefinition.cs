/*
 * Holds the list of column definitions describing an Excel import.
 */
using System.Collections.Generic;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain.Excel
{
    public class ExcelImportDefinition
    {
        public List<ExcelColumnDefinition> Columns { get; set; }
    }
}
