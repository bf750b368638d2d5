/*
 * Pairs a column name with its required, optional or custom classification.
 */
namespace RallaVik.Solutions.Provisioning.Utilities.Domain.Excel
{
    public class ExcelColumnDefinition
    {
        public ExcelColumDefinitionType ColumnDefinitionType { get; set; }
        public string ColumnName { get; set; }
    }
}
