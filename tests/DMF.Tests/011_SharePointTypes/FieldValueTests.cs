using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using RallaVik.DMF.Extensibility.Profiling;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.Types.DocumentGeneration;
using RallaVik.SharePoint.Types.Utilities;
using Xunit;

namespace DMF.Tests.SharePointTypes
{
    /// <summary>
    /// Editing a field's value: display and stored values, choices, people, terms, formatting and events.
    /// </summary>
    public class FieldValueTests
    {
        static Field NewField(string type, string attributes = "", string inner = "")
        {
            return new Field($"<Field ID='{Guid.NewGuid():B}' Type='{type}' Name='F' DisplayName='F' {attributes}>{inner}</Field>");
        }

        const string RedBlue = "<CHOICES><CHOICE>Red</CHOICE><CHOICE>Blue</CHOICE></CHOICES>";

        [Fact]
        public void Choices_MatchTheFieldsChoicesAndFillInOnlyWhenAllowed()
        {
            var single = new FieldValue(NewField("Choice", "FillInChoice='FALSE'", RedBlue), "Blue");
            Assert.Equal("Blue", single.Choice.DisplayName);
            single.DisplayValue = "Green";
            Assert.Null(single.Choice);

            var fillIn = new FieldValue(NewField("Choice", "FillInChoice='TRUE'", RedBlue), "Green");
            Assert.Equal("Green", fillIn.Choice.DisplayName);

            var multi = new FieldValue(NewField("MultiChoice", "", RedBlue), ";#Red;#Green;#Blue;#Red;#");
            Assert.Equal(new[] { "Red", "Blue" }, multi.SelectedChoices.Select(c => c.DisplayName));
        }

        [Fact]
        public void Lookups_StoreTheIdAndSelectByIdOrText()
        {
            var field = NewField("Lookup");
            field.Choices.AddRange(new[] { new Field.Choice("3", "Smith"), new Field.Choice("5", "Jones") });

            var lookup = new FieldValue(field, "3;#Smith");
            Assert.Equal("Smith", lookup.Choice.DisplayName);
            Assert.Equal("3;#;#", lookup.Value);
            lookup.Choice = field.Choices[1];
            Assert.Equal("5;#Jones", lookup.DisplayValue);

            var multiField = NewField("LookupMulti");
            multiField.Choices.AddRange(field.Choices);
            var multi = new FieldValue(multiField, "3;#Smith;#5;#jones");
            Assert.Equal(new[] { "3", "5" }, multi.SelectedChoices.Select(c => c.Id));
        }

        [Fact]
        public void PeopleAndTerms_AreParsedFromTheStoredValue()
        {
            var people = new FieldValue(NewField("UserMulti"), "12;#Ann;#15;#Bob");
            Assert.Equal(new[] { 12, 15 }, people.SelectedPeople.Select(p => p.Id));
            Assert.Equal("Bob", people.SelectedPeople[1].DisplayName);

            var g1 = Guid.NewGuid();
            var g2 = Guid.NewGuid();
            var terms = new FieldValue(NewField("TaxonomyFieldTypeMulti"), $"Red|{g1};7;#Blue|{g2}");
            Assert.Equal(new[] { g1, g2 }, terms.SelectedTerms.Select(t => t.TermId));
            Assert.Equal($"-1;#Red|{g1};7;#Blue|{g2}", terms.Value);
        }

        [Fact]
        public void Conversions_FormatNumbersCurrencyAndBooleansForTheFieldsCulture()
        {
            Assert.Equal("1234.50", new FieldValue(NewField("Number", "LCID='1033' Decimals='2'"), "1,234.5").DisplayValue);
            Assert.Equal("0.00001", new FieldValue(NewField("Number", "LCID='1033'"), "0.00001").DisplayValue);
            Assert.Equal("$1,234.50", new FieldValue(NewField("Currency", "LCID='1033' Decimals='2'"), "1234.5").DisplayValue);
            Assert.Equal("abc", new FieldValue(NewField("Currency", "LCID='1033'"), "abc").DisplayValue);
            Assert.Equal("1", new FieldValue(NewField("Boolean"), "Yes").DisplayValue);
            Assert.Equal("0", new FieldValue(NewField("Boolean"), "false").DisplayValue);
            Assert.Equal(255, new FieldValue(NewField("Text"), new string('x', 300)).DisplayValue.Length);

            var percent = new FieldValue(NewField("Number", "LCID='1033' Percentage='TRUE'"), "0.125");
            Assert.Equal("12.5", percent.DisplayValue);
            Assert.Equal("0.125", NumberFieldValueConverter.ConvertToRawStringValue(percent));

            var german = new FieldValue(NewField("Number", "LCID='1031' Percentage='TRUE'"));
            german.DisplayValue = "1.012,5";
            Assert.Equal("10.125", NumberFieldValueConverter.ConvertToRawStringValue(german));
        }

        sealed class Trace : ITraceProvider
        {
            public readonly List<string> Warnings = new List<string>();
            public void WriteError(string message) { }
            public void WriteWarning(string message) { lock (Warnings) Warnings.Add(message); }
            public void WriteInformation(string message) { }
        }

        [Fact]
        public void Dates_OnlyIso8601IsAcceptedAndAnyOtherTextIsLogged()
        {
            var trace = new Trace();
            Logger.Provider = trace;
            try
            {
                new FieldValue(NewField("DateTime"), "2024-01-02T03:04:05Z");
                new FieldValue(NewField("DateTime"), "02/01/2024 03:04");
            }
            finally
            {
                Logger.Provider = null;
            }
            Assert.Single(trace.Warnings, w => w.Contains("02/01/2024 03:04"));
            Assert.DoesNotContain(trace.Warnings, w => w.Contains("2024-01-02T03:04:05Z"));

            Assert.Equal("2024-01-02T03:04:05Z", new DateTime(2024, 1, 2, 3, 4, 5, DateTimeKind.Utc).ToSharePointISO8601String());
            Assert.True(DateTimeUtility.TryParseGroupByDateTimeString("20240131", out var day));
            Assert.Equal(DateTimeKind.Utc, day.Kind);
            Assert.False(DateTimeUtility.TryParseGroupByDateTimeString("2024-01-31T00:00:00Z", out _));
        }

        [Fact]
        public void Events_ValidatingHandlersDecideAndSubmittedIsRaised()
        {
            IFieldValue value = new FieldValue(NewField("Text"), "draft");
            var submitted = 0;
            value.Submitted += (s, e) => submitted++;
            value.Validating += (s, e) =>
            {
                e.IsValid = ((IFieldValue)s).DisplayValue != "draft";
                e.Message = "Not final";
            };

            var args = new FieldValueValidatingEventArgs();
            ((FieldValue)value).OnValidating(args);
            ((FieldValue)value).OnSubmitted();

            Assert.False(args.IsValid);
            Assert.Equal("Not final", args.Message);
            Assert.Equal(1, submitted);
        }

        [Fact]
        public void Defaults_SharedFieldsStartFromThemAndLibraryDefaultsFillOnlyEmptyValues()
        {
            var site = new miveRenSite(new Uri("http://host/"));
            var ct = new miveRenContentType(SharePointXmlTests.ContentTypeXml, site);
            var shared = new FieldValue(ct.Fields[0]);
            Assert.Equal("Blue", shared.Choice.DisplayName);

            var field = NewField("Choice", "", RedBlue + "<Default>Red</Default>");
            var empty = new FieldValue(field);
            Assert.Equal("", empty.DisplayValue);
            empty.ApplyLibraryDefault();
            Assert.Equal("Red", empty.Choice.DisplayName);

            var set = new FieldValue(field, "Blue");
            set.ApplyLibraryDefault();
            Assert.Equal("Blue", set.DisplayValue);
        }

        [Fact]
        public void BdcResults_ReadRowsAndPickerColumns()
        {
            var table = new DataTable();
            table.Columns.Add("BDCIdentifier");
            table.Columns.Add("Name").ExtendedProperties["ShowInPicker"] = true;
            table.Columns.Add("Code").Caption = "";
            table.Columns.Add("Internal").Caption = "";
            table.Rows.Add("__bk1", "Acme", "A1", "x");
            var field = NewField("BusinessData", "BdcField='Name' SecondaryFieldBdcNames='Code' SecondaryFieldWssNames='Customer Code'");

            var results = new BDCResults(table, field);

            // Shown: columns marked for the picker and columns mapped to a secondary field.
            Assert.Equal(new[] { "Name", "Code" }, results.DisplayFields.Select(d => d.columnName));
            var row = Assert.Single(results.Items);
            Assert.Equal(new[] { "__bk1", "Acme", "A1" }, new[] { row.Id, row.Text, row.DisplayValues["Code"].value });
        }

        [Fact]
        public void ContentTypeTemplates_TellFoldersDocumentSetsAndTemplates()
        {
            Assert.True(new ContentTypeTemplate("Folder", "0x0120", null).IsFolder);
            var docSet = new ContentTypeTemplate("Matter", "0x0120D520", "/Forms/Matter/template.docx");
            Assert.True(docSet.IsDocumentSet && !docSet.IsFolder && docSet.HasValidDocumentTemplate());
            Assert.True(new ContentTypeTemplate("Mail", "0x0101", "t.oft").IsEmail);
            Assert.False(new ContentTypeTemplate("Doc", "0x0101", "t.pdf").HasValidDocumentTemplate());
        }
    }
}
