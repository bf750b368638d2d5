/*
 * Classifies an import column as required, optional or custom.
 */
namespace RallaVik.Solutions.Provisioning.Utilities.Domain.Excel
{
    public enum ExcelColumDefinitionType
    {
        Required,
        Optional,
        Custom
    }
}
