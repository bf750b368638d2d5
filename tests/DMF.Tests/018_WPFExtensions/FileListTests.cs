using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.FileOperations;
using RallaVik.DMF.WPFExtensions.Search;
using RallaVik.SharePoint.Types;
using Xunit;

namespace DMF.Tests
{
    /// <summary>
    /// The file list's logic that needs no WPF object: the query a search mask sends, its refiners and
    /// the rows of the search-results export to Excel.
    /// </summary>
    public class FileListTests
    {
        private static SearchMask CreateMask(params ISearchControlDefinition[] controls)
        {
            var mask = new SearchMask
            {
                Name = "Documents",
                scope = "mvAllSites",
                Controls = controls.ToList(),
                FileTypes = new List<string>(),
                RefinerList = new RefinerList()
            };
            mask.SelectedFields.Add("Title", new SearchSelectField("Title", "Title", string.Empty, false));
            mask.SelectedFields.Add("Author", new SearchSelectField("Author", "Author", string.Empty, false));
            return mask;
        }

        private static string QueryText(string packet)
        {
            XNamespace ns = "urn:Microsoft.Search.Query";
            XElement queryText = XDocument.Parse(packet).Descendants(ns + "QueryText").Single();
            Assert.Equal("MSSQLFT", queryText.Attribute("type")?.Value);
            return queryText.Value;
        }

        [Fact]
        public void SearchMask_FieldValues_BecomeTheQuerySent()
        {
            var title = new TextSearchControlDef { Name = "Title", SearchPredicate = "Like" };
            title.SetDefaultValue("annual report");
            var department = new ChoiceSearchControlDef { Name = "Department" };
            department.Items.Add("Finance team", "Finance");
            department.SetDefaultValue("Finance");
            var modified = new DateSearchControlDef { Name = "Write" };
            modified.SetDefaultValue("2024-01-01#2024-12-31");
            var unused = new DefaultSearchControlDef { Name = "Client" };
            var mask = CreateMask(title, department, modified, unused);
            mask.FileTypes.AddRange(new[] { ".docx", "pdf" });
            mask.Sort = "write-";

            string sql = QueryText(QueryProcessing.ToSQL("https://contoso.example", mask));

            Assert.StartsWith("SELECT \"Title\",\"Author\",\"Path\" FROM Scope() WHERE (\"IsDocument\" = 1) AND (\"scope\" = 'mvAllSites')", sql);
            Assert.Contains("(\"FileExtension\" = 'docx' OR \"FileExtension\" = 'pdf')", sql);
            Assert.Contains("( \"Title\" LIKE '%annual%' AND \"Title\" LIKE '%report%')", sql);
            Assert.Contains("(\"Department\" = 'Finance')", sql);
            Assert.Contains("(\"Write\" >= '2024-01-01' AND \"Write\" <= '2024-12-31')", sql);
            Assert.DoesNotContain("Client", sql);
            Assert.EndsWith("ORDER BY \"Write\" DESC", sql);
        }

        [Fact]
        public void SearchMask_EmptyFields_AddNothing_AndQuotesAreDoubled()
        {
            var title = new TextSearchControlDef { Name = "Title", SearchPredicate = "Like" };
            var author = new DefaultSearchControlDef { Name = "Author" };
            author.SetDefaultValue("O'Brien");
            var modified = new DateSearchControlDef { Name = "Write" };
            var mask = CreateMask(title, author, modified);
            mask.WhereQuery = "\"ContentClass\" = 'STS_ListItem_DocumentLibrary'";

            string sql = QueryText(QueryProcessing.ToSQL("https://contoso.example", mask));

            Assert.Equal("SELECT \"Title\",\"Author\",\"Path\" FROM Scope() WHERE (\"ContentClass\" = 'STS_ListItem_DocumentLibrary') " +
                         "AND (\"scope\" = 'mvAllSites') AND (\"Author\" = 'O''Brien') ORDER BY \"Rank\" DESC", sql);
        }

        [Fact]
        public void SearchMask_ExtraSpacesInATextField_AddNoEmptyTerms()
        {
            var title = new TextSearchControlDef { Name = "Title" };
            title.SetDefaultValue(" annual  report ");
            var author = new TextSearchControlDef { Name = "Author", SearchPredicate = "Like" };
            author.SetDefaultValue("  ");

            string sql = QueryText(QueryProcessing.ToSQL("https://contoso.example", CreateMask(title, author)));

            Assert.Contains("( CONTAINS(Title, '\"annual\"') AND CONTAINS(Title, '\"report\"'))", sql);
            Assert.DoesNotContain("'\"\"'", sql);
            Assert.DoesNotContain("'%%'", sql);
        }

        [Fact]
        public void ApplicationKeywordQuery_RestrictsFileTypesUnlessIgnored()
        {
            var types = new List<string> { ".docx", "msg" };

            Assert.Equal(" (FileExtension:docx OR FileExtension:msg)", QueryProcessing.GetApplicationKeywordQuery(false, string.Empty, types, false));
            Assert.Equal(string.Empty, QueryProcessing.GetApplicationKeywordQuery(false, string.Empty, types, true));
            Assert.Equal(string.Empty, QueryProcessing.GetApplicationKeywordQuery(false, string.Empty, new List<string>(), false));
        }

        [Fact]
        public void RefinerList_PickedValues_BecomeRefinementFilters()
        {
            var refiners = new RefinerList();
            refiners.Refiners.Add(new Refiner("FileType", "Type"));
            refiners.Refiners.Add(new Refiner("Author", "Author"));
            refiners.Refiners.Add(new Refiner("Write", "Modified"));
            refiners.Refiners[0].SelectedFilters.AddRange(new[] { "docx", "pdf" });
            refiners.Refiners[1].SelectedFilters.Add("Anna");

            Assert.Equal("FileType,Author,Write", refiners.GetDelimitedNames());
            Assert.Equal("and(FileType:or(\"docx\",\"pdf\"),Author:equals(\"Anna\"))", refiners.GetDelimitedTokens(true));
            Assert.Equal("docx pdf Anna", refiners.GetDelimitedTokens(false));

            refiners.ClearRefinerFilters();
            Assert.Equal(string.Empty, refiners.GetDelimitedTokens(true));
        }

        private sealed class CountingProgress : IOperationProgress
        {
            public int ProcessedCount { get; private set; }
            public void Increment() => ProcessedCount++;
            public bool DisableCancelButton { get; set; }
            public bool DisableHideButton { get; set; }
        }

        /// <summary>
        /// The export of the loaded search results (header row, one row per result, the sheet) read back with OpenXml: each
        /// cell holds its result's value as SearchResultConverter formats it for the mask's field type.
        /// </summary>
        [Fact]
        public void ExportToExcel_WritesTheResultsValues()
        {
            DMFApplication.InitialiseStrings();
            var mask = CreateMask();
            mask.SelectedFields.Add("Signed", new SearchSelectField("Signed", "Signed", "Boolean", false));
            var filter = new SearchFilter(mask, 50, "http://sp.test");
            var items = new DMFItemsCollection();
            items.FieldNameMappings["Title"] = new FileItemField("Title", "Title", null, "Text");
            items.FieldNameMappings["Signed"] = new FileItemField("Signed", "Signed", null, "Boolean");
            foreach (var (title, signed) in new[] { ("Lease", "1"), ("Invoice", "boolean;#0") })
            {
                var item = new FileListItem { FileName = title + ".docx" };
                item.Fields["Title"] = new FileItemField("Title", "Title", title, "Text");
                item.Fields["Signed"] = new FileItemField("Signed", "Signed", signed, "Boolean");
                items.ItemsCollection.Add(item);
            }

            var progress = new CountingProgress();
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".xlsx");
            try
            {
                ExcelExportUtilities.WriteAvailableSearchResultItemsToExcel(progress, items, filter, path);

                Assert.Equal(2, progress.ProcessedCount);
                using (var document = SpreadsheetDocument.Open(path, false))
                {
                    Assert.Equal("Sheet1", document.WorkbookPart.Workbook.Descendants<Sheet>().Single().Name.Value);
                    var rows = document.WorkbookPart.WorksheetParts.Single().Worksheet.Descendants<Row>()
                        .Select(r => r.Elements<Cell>().Select(c => c.CellValue.Text).ToArray()).ToList();
                    Assert.Equal(new[] { "Type", "Title", "Signed" }, rows[0]);
                    Assert.Equal(new[] { "", "Lease", "Yes" }, rows[1]);
                    Assert.Equal(new[] { "", "Invoice", "No" }, rows[2]);
                    Assert.Equal(3, rows.Count);
                }
            }
            finally
            {
                File.Delete(path);
            }
        }

        private static FileListItem Item(string status, string client)
        {
            var item = new FileListItem { FileName = $"{client}-{status}.docx" };
            item.Fields["Status"] = new FileItemField("Status", "Status", status, "Choice");
            item.Fields["Client"] = new FileItemField("Client", "Client", client, "Text");
            return item;
        }

        /// <summary>
        /// A collapsed grouped view loads a group when it is expanded; a selection may span one
        /// group only (the groups the list counts for the selected items, as FileList does).
        /// </summary>
        [Fact]
        public void GroupBy_ItemsFallIntoTheirGroups()
        {
            var status = new miveRenField { InternalName = "Status", Type = "Choice" };
            var client = new miveRenField { InternalName = "Client", Type = "Text" };
            var groupBy = new GroupBy { GroupByFieldName = "Status", GroupByParentFieldName = "Client" };
            groupBy.GroupByItems.Add(new GroupByItem { Name = "Draft", Parent = "Contoso", GroupByField = status, ParentGroupByField = client });
            groupBy.GroupByItems.Add(new GroupByItem { Name = "Final", Parent = "Contoso", GroupByField = status, ParentGroupByField = client });
            groupBy.GroupByItems.Add(new GroupByItem { Name = "Draft", Parent = "Fabrikam", GroupByField = status, ParentGroupByField = client });

            Assert.True(GroupBy.IsGroupByCollapsed(groupBy));
            groupBy.GroupByExpanded = true;
            Assert.False(GroupBy.IsGroupByCollapsed(groupBy));
            Assert.False(GroupBy.IsGroupByCollapsed(new GroupBy()));

            int GroupsOf(params FileListItem[] selection) =>
                selection.Select(i => groupBy.GroupByItems.FirstOrDefault(g => g.Matches(i))).Where(g => g != null).Distinct().Count();

            Assert.Equal(1, GroupsOf(Item("Draft", "Contoso"), Item("draft", "Contoso")));
            Assert.Equal(2, GroupsOf(Item("Draft", "Contoso"), Item("Draft", "Fabrikam")));
            Assert.Equal(0, GroupsOf(Item("Archived", "Contoso")));
        }

        [Fact]
        public void Paging_GoesBackThroughThePagesSeen()
        {
            var pages = new PageInfoStack();
            pages.Push(string.Empty, false);
            pages.Push("Paged=TRUE&p_ID=30", true);

            Assert.Equal(2, pages.Count);
            Assert.True(pages.LastPageReached);
            Assert.Equal("Paged=TRUE&p_ID=30", pages.Pop());
            Assert.False(pages.LastPageReached);
            Assert.Equal(string.Empty, pages.Pop());
            Assert.Equal(0, pages.Count);
        }
    }
}
