/*
 * Holds one displayable column of a lookup result: the label, the source column name and the row's
 * value.
 */
namespace RallaVik.SharePoint.Types
{
    public class bdcDisplayField
    {
        public string displayName { get; set; }
        public string columnName { get; set; }
        public string value { get; set; }

        public bdcDisplayField()
        { }

        public bdcDisplayField(string display, string column, string val)
        {
            this.displayName = display;
            this.columnName = column; 
            this.value = val;
        }

        /// <summary>
        /// Returns a separate object with the same three values, so setting value on the copy
        /// leaves the original unchanged.
        /// </summary>
        public bdcDisplayField Clone()
        {
            return new bdcDisplayField
            {
                displayName = displayName,
                columnName = columnName,
                value = value,
            };
        }
    }
}
