/*
 * Builds one lookup result from a data row: an identifier, a display text, and extra column values
 * keyed by column name. The row constructor reads the identifier and text columns, then copies
 * each requested display column. Clone gives a copy whose display entries can change without
 * touching the original.
 */
using System;
using System.Data;
using System.Collections.Generic;

namespace RallaVik.SharePoint.Types

{
    [Serializable]
    public class BDCResult
    {
        private string text;
        public string Text { get { return text; } }

        private string id;
        public string Id { get { return id; } }

        private SerializableDictionary<string, bdcDisplayField> displayValues = new SerializableDictionary<string, bdcDisplayField>();
        public SerializableDictionary<string, bdcDisplayField> DisplayValues { get { return displayValues; } }

        public BDCResult()
        {
        }

        public BDCResult(DataRow dr, Field field, List<bdcDisplayField> displayFields)
        {
            // Prefers the BDCIdentifier column and falls back to BdcIdentity when the table lacks
            // it; the row indexer throws if neither column exists.
            if (dr.Table.Columns.Contains("BDCIdentifier"))
                id = Convert.ToString(dr["BDCIdentifier"]);
            else
                id = Convert.ToString(dr["BdcIdentity"]);

            text = Convert.ToString(dr[field.Bdc.BdcField]);

            foreach (bdcDisplayField df in displayFields)
            {
                // Strips the field's encoded display-name prefix from the column name, where
                // spaces are encoded as _x0020_ and the colon as _x003a_. For example, display
                // name Customer Name with column Customer_x0020_Name_x003a__x0020_City reads the
                // row column City.
                var columnValue = Convert.ToString(dr[df.columnName.Replace(field.DisplayName.Replace(" ", "_x0020_") + "_x003a__x0020_", "")]);
                // Only the first display field with a given column name is stored; later
                // duplicates are skipped.
                if (!displayValues.ContainsKey(df.columnName))
                {
                    df.value = columnValue;
                    displayValues.Add(df.columnName, new bdcDisplayField(df.displayName, df.columnName, columnValue));
                }
                    
            }
        }

        public BDCResult(string id, string text)
        {
            this.id = id;
            this.text = text;
        }

        public BDCResult Clone()
        {
            var result = new SerializableDictionary<string, bdcDisplayField>();
            if (DisplayValues != null)
            {
                foreach (var df in DisplayValues)
                {
                    result.Add(df.Key, df.Value.Clone());
                }
            }
            return new BDCResult
            {
                id = Id,
                text = Text,
                displayValues = result,
            };
        }
    }
}
