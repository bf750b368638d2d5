/*
 * Streams a list of search result items into a new one-sheet .xlsx package with OpenXmlWriter. The
 * public helpers share one writer and must run in order: InitializeExcelSheet opens Worksheet and
 * SheetData, WriteColumnHeadersIntoFirstRow writes row 1 and returns the internal field names in
 * column order, WriteDataIntoExcelRows writes one row per item from row 2 using those names, and
 * CloseExcelSheet ends the open elements and writes the workbook part that names the sheet.
 */
using RallaVik.DMF.Types;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace RallaVik.DMF.WPFExtensions.FileOperations
{
    public static class ExcelExportUtilities
    {
        public static void WriteAvailableSearchResultItemsToExcel(
            IOperationProgress progress, IDMFItemsCollection items, SearchFilter currentFilter, string filePath)
        {
            DMFUtilities.Trace.WriteInformation($"Writing {items.ItemsCollection.Count} available search result items to {filePath}.");
            using (var spreadsheetDocument = DocumentFormat. OpenXml.Packaging.SpreadsheetDocument.Create(filePath, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook))
            {
                var worksheetPart = InitializeExcelSheet(spreadsheetDocument, out var openXmlWriter);

                var internalColumnNames = WriteColumnHeadersIntoFirstRow(openXmlWriter, items.FieldNameMappings.Values, currentFilter);


                // Row 1 holds the headers, so data rows start at 2.
                WriteDataIntoExcelRows(openXmlWriter, progress, currentFilter, items, 2, internalColumnNames);
                CloseExcelSheet(openXmlWriter, spreadsheetDocument, worksheetPart);
            }
        }

        /// <summary>
        /// Leaves Worksheet and SheetData open on the out writer, so every row written afterwards
        /// lands inside SheetData; CloseExcelSheet writes the two matching end elements.
        /// </summary>
        public static DocumentFormat.OpenXml.Packaging.WorksheetPart InitializeExcelSheet(
            DocumentFormat.OpenXml.Packaging.SpreadsheetDocument spreadsheetDocument, out DocumentFormat.OpenXml.OpenXmlWriter openXmlWriter)
        {
            DocumentFormat.OpenXml.Packaging.WorkbookPart workbookpart =
                spreadsheetDocument.AddWorkbookPart();

            DocumentFormat.OpenXml.Packaging.WorksheetPart worksheetPart =
                workbookpart.AddNewPart<DocumentFormat.OpenXml.Packaging.WorksheetPart>();

            openXmlWriter = DocumentFormat.OpenXml.OpenXmlWriter.Create(worksheetPart);
            openXmlWriter.WriteStartElement(new DocumentFormat.OpenXml.Spreadsheet.Worksheet());
            openXmlWriter.WriteStartElement(new DocumentFormat.OpenXml.Spreadsheet.SheetData());

            return worksheetPart;
        }

        public static void CloseExcelSheet(
            DocumentFormat.OpenXml.OpenXmlWriter openXmlWriter, DocumentFormat.OpenXml.Packaging.SpreadsheetDocument spreadsheetDocument,
            DocumentFormat.OpenXml.Packaging.WorksheetPart worksheetPart)
        {
            // End SheetData
            openXmlWriter.WriteEndElement();
            // End Worksheet
            openXmlWriter.WriteEndElement();
            // The closed writer cannot be used for the workbook part, so a new writer is created
            // below; reassigning the parameter leaves the caller's variable untouched.
            openXmlWriter.Close();

            openXmlWriter = DocumentFormat.OpenXml.OpenXmlWriter.Create(spreadsheetDocument.WorkbookPart);
            openXmlWriter.WriteStartElement(new DocumentFormat.OpenXml.Spreadsheet.Workbook());
            openXmlWriter.WriteStartElement(new DocumentFormat.OpenXml.Spreadsheet.Sheets());

            // Id is the worksheet part's relationship id, which links this sheet entry to the data
            // written above; if the resource is missing, the ?. and the interpolation leave the
            // name as just "1".
            openXmlWriter.WriteElement(new DocumentFormat.OpenXml.Spreadsheet.Sheet
            {
                Name = $"{System.Windows.Application.Current.Resources["_DMF_Sheet"]?.ToString()}{1}",
                SheetId = 1,
                Id = spreadsheetDocument.WorkbookPart.GetIdOfPart(worksheetPart)
            });
            openXmlWriter.WriteEndElement();
            openXmlWriter.WriteEndElement();
            openXmlWriter.Close();
            openXmlWriter.Dispose();
        }

        /// <summary>
        /// The returned list matches the header cells in order, so entry i is the field of column
        /// i. The first column is fixed to DocIcon, and fields named DocIcon, ignoring case, are
        /// skipped so it is not repeated. Example: fields A, DocIcon, B give the internal names
        /// DocIcon, A, B.
        /// </summary>
        public static IList<string> WriteColumnHeadersIntoFirstRow(
            DocumentFormat.OpenXml.OpenXmlWriter openXmlWriter,
            ICollection<FileItemField> fieldValues, SearchFilter currentFilter)
        {
            var attributes = new List<DocumentFormat.OpenXml.OpenXmlAttribute>
            {
                new DocumentFormat.OpenXml.OpenXmlAttribute(
                    "r", null, 1.ToString())
            };

            openXmlWriter.WriteStartElement(new DocumentFormat.OpenXml.Spreadsheet.Row(), attributes);

            // t=str stores each value inline as text, so no shared string table is needed; the
            // same list serves every header cell.
            attributes = new List<DocumentFormat.OpenXml.OpenXmlAttribute>
            {
                new DocumentFormat.OpenXml.OpenXmlAttribute("t", null, "str")
            };

            openXmlWriter.WriteStartElement(new DocumentFormat.OpenXml.Spreadsheet.Cell(), attributes);
            // A missing resource key yields null here, and ToString then throws.
            openXmlWriter.WriteElement(new DocumentFormat.OpenXml.Spreadsheet.CellValue(System.Windows.Application.Current.Resources["_DMF_P194_Type"].ToString()));
            openXmlWriter.WriteEndElement();


            var columnInternalNames = new List<string> { "DocIcon" };

            foreach (var fieldValue in fieldValues.Where(x =>
                !x.Name.Equals("DocIcon", StringComparison.OrdinalIgnoreCase)))
            {
                openXmlWriter.WriteStartElement(new DocumentFormat.OpenXml.Spreadsheet.Cell(), attributes);
                openXmlWriter.WriteElement(new DocumentFormat.OpenXml.Spreadsheet.CellValue(
                 fieldValue.Name ));

                // Skipping uses the display Name, but the key recorded is InternalName, which the
                // data rows match against item field keys.
                columnInternalNames.Add(fieldValue.InternalName);
                
                openXmlWriter.WriteEndElement();
            }

            openXmlWriter.WriteEndElement();
            
            return columnInternalNames;
        }

        /// <summary>
        /// Returns the row index after the last written row, e.g. starting at 2 with three items
        /// returns 5; null items return rowIndex unchanged.
        /// </summary>
        public static uint WriteDataIntoExcelRows(
            DocumentFormat.OpenXml.OpenXmlWriter openXmlWriter,
            IOperationProgress progress, SearchFilter currentFilter, IDMFItemsCollection items, uint rowIndex,
            IList<string> internalColumnNames)
        {
            if (items != null)
            {
                foreach (var itemsRow in items.ItemsCollection)
                {
                    try
                    {
                        var attributes = new List<DocumentFormat.OpenXml.OpenXmlAttribute>
                    {
                        new DocumentFormat.OpenXml.OpenXmlAttribute(
                            "r", null, rowIndex.ToString())
                    };

                        openXmlWriter.WriteStartElement(new DocumentFormat.OpenXml.Spreadsheet.Row(), attributes);
                        foreach (var columnName in internalColumnNames)
                        {
                            attributes = new List<DocumentFormat.OpenXml.OpenXmlAttribute>
                        {
                            new DocumentFormat.OpenXml.OpenXmlAttribute("t", null, "str")
                        };
                            openXmlWriter.WriteStartElement(new DocumentFormat.OpenXml.Spreadsheet.Cell(), attributes);
                            string fieldValueString = "";
                            // The match ignores case, and two keys that differ only in case make
                            // SingleOrDefault throw.
                            var field = itemsRow.Fields.SingleOrDefault(x => string.Equals(x.Key, columnName, StringComparison.InvariantCultureIgnoreCase));

                            // A null Key is the default pair, meaning the item lacks this field,
                            // so the cell stays empty.
                            if (field.Key != null)
                            {
                                fieldValueString = ConvertFieldValueToLocaleOfUser(field, currentFilter);
                            }

                            openXmlWriter.WriteElement(new DocumentFormat.OpenXml.Spreadsheet.CellValue(fieldValueString));
                            openXmlWriter.WriteEndElement();
                        }
                        openXmlWriter.WriteEndElement();
                        rowIndex++;
                    }
                    finally
                    {
                        // Runs in finally so progress advances once per item even when that item
                        // throws; the exception still propagates.
                        progress.Increment();
                    }
                }
            }

            return rowIndex;
        }

        private static string ConvertFieldValueToLocaleOfUser(KeyValuePair<string, FileItemField> field,SearchFilter currentFilter)
        {
            var converter = new SearchResultConverter();
            // The current filter goes in as the converter parameter, and a non-string result
            // becomes null through the as cast.
            return converter.Convert(field.Value, null, currentFilter, CultureInfo.CurrentCulture) as string;
        }
    }
}
