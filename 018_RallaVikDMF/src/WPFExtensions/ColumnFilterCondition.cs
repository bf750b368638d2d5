/*
 * Holds one column filter: a text value and a match type that may be left null.
 */
namespace RallaVik.DMF.WPFExtensions
{
    public class ColumnFilterCondition
    {
        public ColumnFilterMatchType? MatchType { get; set; }

        public string Value { get; set; } = string.Empty;

        public ColumnFilterCondition() { }

        public ColumnFilterCondition(string value, ColumnFilterMatchType? matchType = null)
        {
            // A null argument is stored as an empty string, so this constructor never leaves Value
            // null.
            Value = value ?? string.Empty;
            MatchType = matchType;
        }

    }
}
