using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows;
using Microsoft.Office.Core;
using rallavik.office.utilities;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;

namespace DMF.Tests
{
    /// <summary>
    /// The Office wrappers (027) on the in-memory Excel stand-in, whose web workbooks come from the stand-in library.
    /// </summary>
    public class OfficeUtilitiesTests
    {
        private sealed class Ribbon : IRibbonUI
        {
            public int Invalidations;
            public void Invalidate() => Invalidations++;
        }

        private static string NewUrl(string extension) => $"https://sp.example/Shared Documents/{Guid.NewGuid():N}.{extension}";

        /// <summary>
        /// Runs an asynchronous check-out / check-in behaviour's background work (its bw_DoWork) for the file on a thread
        /// that owns a WPF application (in place of Application.Current meanwhile), so DispatcherUtility runs the Office
        /// calls inline (Mono's Dispatcher.Invoke from another thread never returns). Returns what the work threw, or null;
        /// fails when it has not ended within 10 s.
        /// </summary>
        private static Exception DoWork(string behaviour, IOfficeFile file, params object[] args)
        {
            var type = typeof(OfficeFile).Assembly.GetType("rallavik.office.utilities." + behaviour);
            var instance = Activator.CreateInstance(type, BindingFlags.NonPublic | BindingFlags.Instance, null, new object[] { file }.Concat(args).ToArray(), null);
            var current = typeof(Application).GetProperty(nameof(Application.Current));
            var previous = Application.Current;
            Exception error = null;
            var thread = new Thread(() =>
            {
                current.SetValue(null, null);
                new Application();
                _ = System.Windows.Threading.Dispatcher.CurrentDispatcher; // the UI thread's, as WPF makes it
                try
                {
                    type.GetMethod("bw_DoWork", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(instance, new object[] { null, new DoWorkEventArgs(file.FullName) });
                }
                catch (TargetInvocationException e)
                {
                    error = e.InnerException;
                }
            }) { IsBackground = true };
            thread.Start();
            var ended = thread.Join(10000);
            current.SetValue(null, previous);
            Assert.True(ended, behaviour + " has not ended");
            return error;
        }

        [Fact]
        public void CheckOut_SaveOverCurrentVersion_CheckIn()
        {
            var excel = new Excel.ApplicationClass();
            var app = new ExcelApplication(excel);
            var ribbon = new Ribbon();
            app.Ribbon = ribbon;
            var editModeChanges = new List<IOfficeFile>();
            app.WorkbookEditModeChanged += editModeChanges.Add;
            var url = NewUrl("xlsx");
            var workbook = new ExcelWorkbook(excel.Workbooks.Open(url), app.Files);
            var library = LibraryFile.Get(url);
            Assert.True(workbook.ReadOnly);

            workbook.CheckOut();
            Assert.True(workbook.IsCheckedOut());
            Assert.False(workbook.ReadOnly);
            // The tracked wrapper saw the edit mode change on the command bars' update; the ribbon was redrawn.
            var tracked = Assert.Single(editModeChanges);
            Assert.Equal(url, tracked.FullName);
            Assert.Equal(1, ribbon.Invalidations);

            workbook.Saved = false;
            workbook.SaveOverCurrentVersion(true, "typo");
            Assert.Equal((1, 0, "typo"), (library.Major, library.Minor, library.LastComments));
            Assert.True(workbook.Saved);
            Assert.True(workbook.IsCheckedOut());
            Assert.True(app.IsFileOpen(workbook.Name));

            workbook.CheckIn("release", OfficeUtils.MsoCheckInVersionType.msoCheckInMajorVersion, true);
            Assert.Equal((2, 0, "release"), (library.Major, library.Minor, library.LastComments));
            Assert.False(library.CheckedOut);
            Assert.Equal(0, app.FileCount);
        }

        [Fact]
        public void CheckOut_RefusedWhileExcelIsBusy_RetriesThenThrows()
        {
            var excel = new Excel.ApplicationClass();
            var app = new ExcelApplication(excel);
            var url = NewUrl("xlsm");
            excel.Workbooks.Open(url);

            excel.CellEditMode = true;
            var watch = Stopwatch.StartNew();
            var e = Assert.Throws<COMException>(() => app.CanCheckOut(url));
            Assert.Contains("800AC472", e.Message);
            Assert.True(watch.ElapsedMilliseconds >= 900, "ten retries 100 ms apart");

            excel.CellEditMode = false;
            Assert.True(app.CanCheckOut(url));
            app.CheckOut(url);
            Assert.False(app.CanCheckOut(url));
            Assert.Throws<COMException>(() => app.CheckOut(url));
        }

        [Fact]
        public void CheckOutAsync_ByTheMenuCommandWhileAnotherWorkbookIsActive_Ends()
        {
            var excel = new Excel.ApplicationClass();
            var app = new ExcelApplication(excel);
            var workbook = new ExcelWorkbook(excel.Workbooks.Open(NewUrl("xlsx")), app.Files);
            excel.Workbooks.Open(NewUrl("xlsx"));

            Assert.Null(DoWork("Behaviour_CheckOutAsync", workbook, false, true));
            Assert.False(workbook.IsCheckedOut());
            Assert.True(excel.DisplayAlerts);
        }

        /// <summary>A workbook whose check-in the server refuses (as for missing required properties): it stays checked out.</summary>
        private sealed class RefusedCheckInWorkbook : ExcelWorkbook
        {
            public RefusedCheckInWorkbook(Excel.Workbook workbook, OfficeFiles files) : base(workbook, files) { }

            public override void CheckIn(string comments, OfficeUtils.MsoCheckInVersionType type, bool closeDocument) =>
                throw new COMException("The file could not be checked in.");
        }

        [Fact]
        public void CheckInAsync_RefusedWhileTheWorkbookStaysCheckedOut_EndsWithTheError()
        {
            var excel = new Excel.ApplicationClass();
            var app = new ExcelApplication(excel);
            var workbook = new RefusedCheckInWorkbook(excel.Workbooks.Open(NewUrl("xlsx")), app.Files);
            workbook.CheckOut();

            Assert.IsType<COMException>(DoWork("Behaviour_CheckInAsync", workbook, "release", OfficeUtils.MsoCheckInVersionType.msoCheckInMajorVersion, true));
            Assert.True(workbook.IsCheckedOut());
        }

        [Fact]
        public void CheckInAsync_OfAWorkbookThatIsNotCheckedOut_FailsWithTheError()
        {
            var excel = new Excel.ApplicationClass();
            var app = new ExcelApplication(excel);
            var url = NewUrl("xlsx");
            var workbook = new ExcelWorkbook(excel.Workbooks.Open(url), app.Files);

            var error = DoWork("Behaviour_CheckInAsync", workbook, "release", OfficeUtils.MsoCheckInVersionType.msoCheckInMajorVersion, true);
            Assert.Contains("not checked out", Assert.IsType<COMException>(error).Message);
            Assert.Equal(1, LibraryFile.Get(url).Major);
        }

        [Fact]
        public void FileTypeTables()
        {
            Assert.True(OfficeFile.IsXmlFileFormat(".DOCX"));
            Assert.True(OfficeFile.IsXmlFileFormat(""));
            Assert.False(OfficeFile.IsXmlFileFormat("doc"));
            Assert.False(OfficeFile.IsXmlFileFormat("docx1"));
            Assert.True(OfficeFile.SupportsPropertyPromotion("xls"));
            Assert.False(OfficeFile.SupportsPropertyPromotion("dot"));
            Assert.True(OfficeFile.IsOfficeFileType("dot"));

            Assert.Equal(51, ExcelWorkbook.xlGetFileFormat("Book1.xlsx"));
            Assert.Equal(-4143, ExcelWorkbook.xlGetFileFormat("XLS"));
            Assert.Equal(57, ExcelWorkbook.xlGetFileFormat("pdf"));
            Assert.Throws<InvalidOperationException>(() => ExcelWorkbook.xlGetFileFormat("docx"));

            Assert.Equal(24, PowerPointPresentation.ppGetFileFormat("deck.pptx"));
            Assert.Equal(32, PowerPointPresentation.ppGetFileFormat("PDF"));
            Assert.Throws<InvalidOperationException>(() => PowerPointPresentation.ppGetFileFormat(".xlsx"));

            Assert.Equal(12, WordDocument.wdGetFileFormat("memo.docx"));
        }

        [Fact]
        public void ServerProperties_WriteAndReadPropertiesPart()
        {
            var excel = new Excel.ApplicationClass();
            var app = new ExcelApplication(excel);
            var workbook = new ExcelWorkbook(excel.Workbooks.Open(NewUrl("xlsx")), app.Files);
            const string ns = "http://schemas.microsoft.com/office/2006/metadata/properties";
            var xml = $@"<p:properties xmlns:p='{ns}'>
                  <documentManagement>
                    <Project_x0020_Code xmlns='urn:fields'>PX-7</Project_x0020_Code>
                    <Site xmlns='urn:fields'><Url>http://intranet/site</Url><Description>Intranet</Description></Site>
                    <Owner xmlns='urn:fields'><UserInfo><DisplayName>Ann Lee</DisplayName><AccountId>12</AccountId><AccountType>User</AccountType></UserInfo></Owner>
                  </documentManagement>
                </p:properties>";

            workbook.ServerProperties.Add(xml);

            var read = workbook.ServerProperties;
            Assert.Equal(3, read.Count);
            Assert.Equal("PX-7", read["Project Code"].Value);
            Assert.Equal("Project_x0020_Code", read["Project Code"].InternalName);
            Assert.Equal("http://intranet/site, Intranet", Assert.IsType<ServerProperty_Url>(read["Site"]).Value);
            Assert.Equal("12;#Ann Lee", Assert.IsType<ServerProperty_User>(read["Owner"]).Value);
            Assert.Null(read["Missing"]);

            read.Delete();
            Assert.Equal(0, workbook.CustomXmlParts.Count);
            Assert.Equal(0, workbook.ServerProperties.Count);
            Assert.Throws<System.Xml.XmlException>(() => workbook.ServerProperties.Add("<p:properties"));
        }

        [Fact]
        public void Version_IsValidVersion()
        {
            Assert.True(rallavik.office.utilities.Version.IsValidVersion("1.0.3.11", "1.0.3"));
            Assert.True(rallavik.office.utilities.Version.IsValidVersion("1.1.0", "1.0.9"));
            Assert.False(rallavik.office.utilities.Version.IsValidVersion("1.0.2", "1.0.3"));
            Assert.False(rallavik.office.utilities.Version.IsValidVersion("0.9.9", 1, 0, 0));
            Assert.Throws<IndexOutOfRangeException>(() => rallavik.office.utilities.Version.IsValidVersion("1.0", "1.0.0"));
        }
    }
}
