/*
 * Turns a data table into lookup results by first choosing which columns to show and then building
 * one result per row. DisplayFields must be filled before the row loop, because each result reads
 * it.
 */
using System;
using System.Data;
using System.Collections.Generic;

namespace RallaVik.SharePoint.Types

{
    public class BDCResults
    {
        public List<bdcDisplayField> DisplayFields { get; } = new List<bdcDisplayField>();
        public List<BDCResult> Items { get; } = new List<BDCResult>();
        private readonly Field _field;

        public BDCResults(DataTable dt, Field field)
        {
            _field = field;
            foreach (DataColumn dc in dt.Columns)
            {
                if (dc.ColumnName != "BDCIdentifier")
                {
                    string show = "";
                    // A column is kept when ShowInPicker is true or the column has a mapped
                    // secondary name; the stored entry uses the raw caption, not the computed
                    // label.
                    if (Convert.ToBoolean(dc.ExtendedProperties["ShowInPicker"]))
                        show = dc.ColumnName;

                    string disp = dc.Caption != "" ? dc.Caption : GetWssName(dc.ColumnName);
                    if ((show != "" || GetWssName(dc.ColumnName) != "") && disp != "")
                        show = disp;

                    if (show != "")
                        DisplayFields.Add(new bdcDisplayField(dc.Caption, dc.ColumnName, ""));
                }
            }

            foreach (DataRow dr in dt.Rows)
            {
                var item = new BDCResult(dr, field, DisplayFields);
                Items.Add(item);
            }

        }

        private string GetWssName(string columnName)
        {
            var bdcNames = _field.Bdc.SecondaryFieldBdcNames.Split(':');
            var wssNames = _field.Bdc.SecondaryFieldWssNames.Split(':');

            int index = 0;

            // Matches by position in the two colon-separated lists, so BDC names A:B with WSS
            // names X:Y map B to Y; no match gives an empty string.
            foreach (var bdcName in bdcNames)
            {
                if (bdcName == columnName)
                    return wssNames[index];
                index++;
            }
            return "";
        }
    }
}
