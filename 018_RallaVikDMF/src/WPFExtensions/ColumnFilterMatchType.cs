/*
 * Lists the comparisons a column filter can apply to a value.
 */
namespace RallaVik.DMF.WPFExtensions
{
    public enum ColumnFilterMatchType { Contains, Equal, BeginsWith, NotEqual,
        LessThan, LessThanOrEqual, GreaterThan, GreaterThanOrEqual
    }
}
