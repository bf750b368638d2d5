/*
 * Runs a search filter in the background, keeps one page of results with their total counts, pages
 * through them and exports them to an Excel workbook. Every RefreshFiles overload ends in the
 * parameterless RefreshFiles on the dispatcher, which clears the list and starts a
 * BackgroundWorker. The worker calls IssueSearchRequest, which sends either a server SQL search or
 * a client-only search and wraps the outcome in a worker result type. The completion handler
 * returns to the main thread, drops results from a replaced worker, reads the counts, stores the
 * items, works out the next page marker and raises DataLoadedEvent with the refiner data. Export
 * either re-queries every page in 500-row blocks or writes only the items already loaded.
 */
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Spreadsheet;
using RallaVik.DMF.Outlook.Rules;
using RallaVik.DMF.WPFExtensions.Search;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Types;
using RallaVik.DMF.Utilities;
using RallaVik.DMF.WPFExtensions.FileOperations;
using FileOperation = RallaVik.DMF.Types.FileOperation;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Properties;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Xml.Linq;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Search-backed file list. Most members cast CurrentItemFilter straight to SearchFilter, so
    /// any other filter type makes them throw InvalidCastException.
    /// </summary>
    class SearchResultsData : FileData
    {
        /// <summary>
        /// These locks are static, so every SearchResultsData instance shares them. ItemsLock is
        /// held only briefly, not for the length of a search request.
        /// </summary>
        static readonly object searchStatusLock = new object();
        /// <summary>
        /// Guards only the IsBusy reset inside Status_DataLoadedEvent.
        /// </summary>
        static readonly object completeLock = new object();
        /// <summary>
        /// Taken when the constructor sets the filter, when DoWork clears FilesLoaded, and for up
        /// to one second in Dispose.
        /// </summary>
        static readonly object ItemsLock = new object();

        /// <summary>
        /// The worker for the newest request. The completion handler compares its sender against
        /// this field by reference, so results from a worker that has since been replaced are
        /// thrown away.
        /// </summary>
        private BackgroundWorker bw;

        public override event LocationHasChanges LocationHasChangesEvent;
        public override event CollectionChanged CollectionChangedEvent;
        public override event ParentCollectionChanged ParentCollectionChangedEvent;
        /// <summary>
        /// Total number of matches reported by the last search. CanMoveNext, the next-page marker
        /// and the export loop all use it as their upper bound.
        /// </summary>
        internal long SearchTotalCount { get; set; }

        /// <summary>
        /// All results the search found (not only this page), and whether the server counted them exactly.
        /// </summary>
        internal long TotalItemCount { get; set; }
        internal bool ItemCountExact { get; set; }

        /// <summary>
        /// Clears IsBusy and then forwards the message and payload to DataLoadedEvent subscribers.
        /// The completion handler calls it while still holding searchStatusLock, and
        /// RefreshFiles(list) calls it with "Complete".
        /// </summary>
        private void Status_DataLoadedEvent(string message, object data)
        {
            lock (completeLock)
            {
                this.Status.IsBusy = false;
            }

            DataLoadedEvent?.Invoke(message, data);
        }

        /// <summary>
        /// Only stores the filter and subscribes to Status. No search runs until a RefreshFiles
        /// overload is called, and Dispose removes the subscription again.
        /// </summary>
        public SearchResultsData(ItemFilter filter)
        {
            lock (ItemsLock)
            {
                this.CurrentItemFilter = filter;
                Status.DataLoadedEvent += Status_DataLoadedEvent;
            }
        }

        public override event DataLoaded DataLoadedEvent;

        /// <summary>
        /// Does nothing while a load is in progress (FilesLoaded false). It pushes the current
        /// PageInfo together with whether nextPageInfo is empty. The rows requested are then moved
        /// forward by RefreshFiles(MoveNext), which adds PageSize to Mask.StartRow.
        /// </summary>
        public override void MoveNext()
        {
            if (Status.FilesLoaded)
            {
                pageInfoStack.Push(((SearchFilter)CurrentItemFilter).PageInfo, string.IsNullOrEmpty(Items.nextPageInfo));

                ((SearchFilter)CurrentItemFilter).PageInfo = Items.nextPageInfo;

                RefreshFiles(FileOperation.MoveNext);
            }
        }

        /// <summary>
        /// Restores the last pushed PageInfo, or an empty string if the stack is null or empty.
        /// RefreshFiles(MovePrevious) then subtracts PageSize from Mask.StartRow, which is the
        /// value the search request actually reads.
        /// </summary>
        public override void MovePrevious()
        {
            if (Status.FilesLoaded)
            {
                if (pageInfoStack != null && pageInfoStack.Count > 0)
                {
                    ((SearchFilter)CurrentItemFilter).PageInfo = pageInfoStack.Pop();
                }
                else
                {
                    ((SearchFilter)CurrentItemFilter).PageInfo = "";
                }

                RefreshFiles(FileOperation.MovePrevious);
            }
        }

        /// <summary>
        /// Runs on the dispatcher under searchStatusLock, so two refreshes cannot interleave the
        /// swap of the worker. Any exception is logged and stored in Status.LoadException and is
        /// not rethrown.
        /// </summary>
        public override void RefreshFiles()
        {
            DispatcherUtility.Invoke(delegate
            {
                lock (searchStatusLock)
                {
                    try
                    {
                        Status.IsBusy = true;

                        // IsBusy has already been set to true at this point, and returning here
                        // leaves it that way.
                        if (CurrentItemFilter is null)
                        {
                            return;
                        }

                        Items?.ItemsCollection?.Clear();

                        // A busy worker is only asked to cancel, and bw_DoWork never checks
                        // CancellationPending, so it still runs to the end. Clearing the field
                        // makes its completion fail the ReferenceEquals test and be ignored.
                        if (bw != null)
                        {
                            if (bw.IsBusy)
                            {
                                bw.CancelAsync();
                                bw = null;
                            }
                        }

                        // An idle worker is reused. Handlers are attached only when a worker is
                        // created, so they are never added twice.
                        if (bw is null)
                        {
                            bw = new BackgroundWorker();
                            bw.WorkerSupportsCancellation = true;
                            bw.DoWork += bw_DoWork;
                            bw.RunWorkerCompleted += BackgroundWorker_RunWorkerCompleted;
                        }

                        // Passes the same filter object that CurrentItemFilter holds, so the
                        // worker reads the Mask.StartRow value as it is when the request starts.
                        bw.RunWorkerAsync(new FileWorkerArgs((SearchFilter)CurrentItemFilter, FileOperation.RefreshWithoutCache));
                    }
                    catch (Exception ex)
                    {
                        DMFUtilities.Trace.WriteError($"Error refreshing search files. {ex}");
                        Status.LoadException = ex;
                    }
                }
            });
        }

        /// <summary>
        /// Runs on a thread-pool thread. Clearing FilesLoaded makes MoveNext and MovePrevious do
        /// nothing until the completion handler sets it again. Only RefreshWithoutCache sends a
        /// request, so any other operation leaves e.Result null. Exceptions are caught here, which
        /// means e.Error stays null and the failure is seen only through LoadException.
        /// </summary>
        private void bw_DoWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                lock (ItemsLock)
                {
                    Status.FilesLoaded = false;
                }

                FileWorkerArgs args = (FileWorkerArgs)e.Argument;
                var op = args.Operation;
                var currentFilter = args.Filter;

                if (op == FileOperation.RefreshWithoutCache)
                {
                    e.Result = IssueSearchRequest(currentFilter, currentFilter.Mask.StartRow, currentFilter.PageSize);
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Error refreshing search files. {ex}");
                Status.LoadException = ex;
            }
        }

        /// <summary>
        /// Carries the filter and operation through RunWorkerAsync as one object.
        /// </summary>
        private class FileWorkerArgs
        {
            public SearchFilter Filter { get; }
            public FileOperation Operation { get; }

            public FileWorkerArgs(SearchFilter filter, FileOperation op)
            {
                Filter = filter;
                Operation = op;
            }
        }

        /// <summary>
        /// Common base that lets the export loop read Items without knowing which search path
        /// produced the result.
        /// </summary>
        private class WorkerResults
        {
            public IDMFItemsCollection Items { get; protected set; }
        }

        /// <summary>
        /// Result of the server search. The XML holds the count attributes and is also sent to
        /// subscribers as refiner data.
        /// </summary>
        private class SearchWorkerResults : WorkerResults
        {
            public XDocument Results { get; }

            public SearchWorkerResults(IDMFItemsCollection items, XDocument results)
            {
                Items = items;
                Results = results;
            }
        }

        /// <summary>
        /// Result of the client-only search. Counts and refiners come back as values rather than as
        /// XML.
        /// </summary>
        private class ClientOnlySearchWorkerResults : WorkerResults
        {
            public int TotalRows { get; }
            public bool IsExact { get; }
            public List<ClientOnlyRefiner> Refiners { get; }

            public ClientOnlySearchWorkerResults(IDMFItemsCollection items, int totalRows, bool isExact, List<ClientOnlyRefiner> refiners)
            {
                Items = items;
                TotalRows = totalRows;
                IsExact = isExact;
                Refiners = refiners;
            }
        }

        /// <summary>
        /// An async void handler. The outer try exists so that no exception escapes it; anything
        /// that does is only logged. It switches to the main thread before taking searchStatusLock.
        /// </summary>
        private async void BackgroundWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            try
            {
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();

                lock (searchStatusLock)
                {
                    // A worker that has been replaced by a newer search is ignored.
                    if (!ReferenceEquals(sender, bw))
                    {
                        return;
                    }

                    try
                    {
                        // Sets the status flags and rethrows the worker's exception into the inner
                        // catch below, which records it as LoadException.
                        if (e.Error != null)
                        {
                            this.Status.IsBusy = false;
                            this.Status.SchemaLoaded = true;
                            this.Status.FilesLoaded = true;
                            throw e.Error;
                        }

                        // The returns here and below leave the inner try. The finally still clears
                        // IsBusy, but FilesLoaded is not set and no DataLoaded event is raised.
                        SearchFilter currentFilter = this.CurrentItemFilter as SearchFilter;
                        if (currentFilter is null)
                        {
                            return;
                        }

                        var result = e.Result;

                        if (result is SearchWorkerResults searchResult)
                        {
                            // Counts are read from the XML before Items is replaced.
                            ProcessSearchWorkerResults(searchResult.Results, currentFilter);
                            this.Items = searchResult.Items;
                        }
                        else if (result is ClientOnlySearchWorkerResults clientOnlySearchResult)
                        {
                            var workerResult = ProcessClientOnlySearchWorkerResults(clientOnlySearchResult);
                            this.Items = workerResult.Items;
                        }
                        else
                        {
                            return;
                        }

                        // Next-page marker. Example: FileListReturnRows 50 and StartRow 0 give
                        // "50". With SearchTotalCount 120, which is greater than 50, it becomes
                        // "100". With a total of 40 it stays "50".
                        int pageCnt = DMFUtilities.DMFSettings.Current.FileListReturnRows.Value;
                        Items.nextPageInfo = (currentFilter.Mask.StartRow + pageCnt).ToString();
                        if (string.IsNullOrEmpty(Items.nextPageInfo))
                        {
                            if (this.SearchTotalCount > pageCnt)
                            {
                                Items.nextPageInfo = (pageCnt + 1).ToString();
                            }
                        }
                        else
                        {
                            if (this.SearchTotalCount > int.Parse(Items.nextPageInfo, System.Globalization.NumberFormatInfo.CurrentInfo))
                            {
                                Items.nextPageInfo = (int.Parse(Items.nextPageInfo, System.Globalization.NumberFormatInfo.CurrentInfo) + pageCnt).ToString();
                            }
                        }

                        this.Status.SchemaLoaded = true;
                    }
                    catch (Exception ex)
                    {
                        DMFUtilities.Trace.WriteError($"Loading search results failed. {ex}");
                        this.Status.LoadException = ex;
                    }
                    finally
                    {
                        this.Status.IsBusy = false;
                    }

                    // Set after both success and a caught failure, so paging works again either
                    // way.
                    this.Status.FilesLoaded = true;

                    // send the refiner data to subscribers
                    if (e.Result is SearchWorkerResults searchWorkerResult && searchWorkerResult.Results != null)
                    {
                        Status_DataLoadedEvent("SearchRefinersLoaded", searchWorkerResult.Results);
                    }
                    else
                    {
                        Status_DataLoadedEvent("SearchRefinersLoaded", (e.Result as ClientOnlySearchWorkerResults)?.Refiners);
                    }
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
        }

        /// <summary>
        /// Static so the export can call it from a background thread with its own startRow and
        /// pageSize. Those arguments set the page that is fetched; the rest of the query comes from
        /// filter.Mask. A non-lite mask becomes SQL through QueryProcessing.ToSQL and goes to
        /// searchSQL with refiner names and tokens, sort and location. A lite mask goes to
        /// searchClientOnly, which returns the counts through out parameters.
        /// </summary>
        private static object IssueSearchRequest(SearchFilter currentFilter, int startRow, int pageSize)
        {
            if (!currentFilter.Mask.isLite)
            {
                String strSQL = QueryProcessing.ToSQL(currentFilter.Mask.ServerLocation, currentFilter.Mask);

                XDocument results;
                IDMFItemsCollection n = currentFilter.Mask.searchSQL(strSQL, currentFilter, out results,
                                                    startRow, pageSize,
                                                    currentFilter.Mask.RefinerList.GetDelimitedNames(),
                                                    currentFilter.Mask.RefinerList.GetDelimitedTokens(currentFilter.Mask.isLite),
                                                    currentFilter.Mask.Sort, currentFilter.Mask.Location);

                return new SearchWorkerResults(n, results);
            }
            else
            {
                int totalRows;
                bool isExact;

                // The callee always assigns the out parameter, so this list is replaced.
                var refiners = new List<ClientOnlyRefiner>();
                IDMFItemsCollection n = currentFilter.Mask.searchClientOnly(currentFilter, out totalRows, out isExact, out refiners,
                                                    startRow, pageSize,
                                                    currentFilter.Mask.RefinerList.GetDelimitedNames(),
                                                    currentFilter.Mask.RefinerList.GetDelimitedTokens(currentFilter.Mask.isLite));

                return new ClientOnlySearchWorkerResults(n, totalRows, isExact, refiners);
            }
        }

        /// <summary>
        /// Copies TotalRows into both counts by formatting and parsing it (for example 1234 becomes
        /// 1234L) and copies the exactness flag.
        /// </summary>
        private ClientOnlySearchWorkerResults ProcessClientOnlySearchWorkerResults(ClientOnlySearchWorkerResults workerResult)
        {
            this.SearchTotalCount = long.Parse(workerResult.TotalRows.ToString(), System.Globalization.NumberFormatInfo.CurrentInfo);
            this.TotalItemCount = long.Parse(workerResult.TotalRows.ToString(), System.Globalization.NumberFormatInfo.CurrentInfo);
            this.ItemCountExact = workerResult.IsExact;
            return workerResult;
        }

        /// <summary>
        /// Retrieve the TotalResults count from the resultant data (which xml - dataset fragmentized, or dataTable - is dependent on site settings).
        /// The Total Results attributes is added at the server and compensates for the fact that the DataSet return suppresses it. Server side also
        /// returns (when it can) an exact count of results matching the search critetia (not just those returned in the given set maxRows for this request).
        /// Not so in Xslt etc where maxResults takes precedence. The active search page uses this value perform NPI checks etc whislt the Maximum search results
        /// uses it perform the count it displays.
        /// </summary>
        /// <param name="results"></param>
        /// <param name="currentFilter"></param>
        private void ProcessSearchWorkerResults(XDocument results, SearchFilter currentFilter)
        {
            // Reads the counts from the first matching attribute across all root elements found. A
            // missing attribute makes First throw and a malformed value makes Parse throw; both
            // reach the completion handler's catch and end up in LoadException.
            IEnumerable<XElement> fi = FindRootElement(results, currentFilter);

            // maybe a pointless if/else but may want to handle the two cases differently 
            // at some point (ie if one case got the attribute with a different path)
            if (!currentFilter.Mask.isLite)
            {
                if (fi.Any())
                {
                    SearchTotalCount = long.Parse(fi.Attributes("resultCount").First().Value, System.Globalization.NumberFormatInfo.CurrentInfo);
                    TotalItemCount = long.Parse(fi.Attributes("resultCount").First().Value, System.Globalization.NumberFormatInfo.CurrentInfo);
                    ItemCountExact = bool.Parse(fi.Attributes("exactCount").First().Value);
                }
                else
                {
                    // With no NewDataSet element, the server path reports zero results and marks
                    // that count as exact.
                    SearchTotalCount = 0L;
                    TotalItemCount = 0L;
                    ItemCountExact = true;
                }
            }
            else
            {
                // With no Results element, the lite path keeps the counts from the previous
                // search.
                if (fi.Any())
                {
                    SearchTotalCount = long.Parse(fi.Attributes("TotalRows").First().Value, System.Globalization.NumberFormatInfo.CurrentInfo);
                    TotalItemCount = long.Parse(fi.Attributes("TotalRows").First().Value, System.Globalization.NumberFormatInfo.CurrentInfo);
                    ItemCountExact = bool.Parse(fi.Attributes("IsTotalRowsExact").First().Value);
                }
            }
        }

        /// <summary>
        /// Picks the Results element for lite masks and NewDataSet otherwise. ToList makes the list
        /// once so that Any and Attributes do not walk the document again.
        /// </summary>
        private static IEnumerable<XElement> FindRootElement(XDocument results, SearchFilter currentFilter)
        {
            IEnumerable<XElement> fi;
            if (currentFilter.Mask.isLite)
            {
                fi = results.Descendants("Results").Select(p => p).ToList();
            }
            else
            {
                fi = results.Descendants("NewDataSet").Select(p => p).ToList();
            }
            return fi;
        }

        /// <summary>
        /// Moves Mask.StartRow by PageSize before refreshing. Example: with PageSize 50, MoveNext
        /// takes StartRow from 0 to 50 and MovePrevious takes it from 50 back to 0. Nothing stops
        /// StartRow going below zero; only CanMovePrevious stands in the way. Operations other than
        /// the three shown do nothing.
        /// </summary>
        public override void RefreshFiles(FileOperation operation)
        {
            DispatcherUtility.Invoke(delegate
            {
                SearchFilter filter = (SearchFilter)CurrentItemFilter;
                if (operation == FileOperation.RefreshOnly)
                {
                    RefreshFiles();
                }
                else if (operation == FileOperation.MoveNext)
                {
                    filter.Mask.StartRow = filter.Mask.StartRow + filter.PageSize;
                    RefreshFiles();
                }
                else if (operation == FileOperation.MovePrevious)
                {
                    filter.Mask.StartRow = filter.Mask.StartRow - filter.PageSize;
                    RefreshFiles();
                }
            });
        }

        /// <summary>
        /// Same as RefreshFiles(); the worker always asks for RefreshWithoutCache.
        /// </summary>
        public override void RefreshFilesWithoutCache()
        {
            RefreshFiles();
        }

        /// <summary>
        ///     Refresh the files and override the applicationFiler
        /// </summary>
        /// <param name="filter"></param>
        public void RefreshFilesNoApplicationFilter(ItemFilter filter)
        {
            // Changes the caller's filter object by turning off UseApplicationFilter, then
            // refreshes with it. A filter that is not a SearchFilter throws
            // NotImplementedException inside the dispatcher delegate.
            DispatcherUtility.Invoke(delegate
            {
                if (filter is SearchFilter)
                {
                    CurrentItemFilter = filter;
                    ((SearchFilter)(CurrentItemFilter)).Mask.UseApplicationFilter = false;
                    RefreshFiles(filter);
                }
                else
                {
                    throw new NotImplementedException(
                        "Non-search based filters are not supported by this data set type.");
                }
            });
        }

        /// <summary>
        /// Replaces the current filter without resetting StartRow, so the new filter's own
        /// Mask.StartRow decides which page is fetched.
        /// </summary>
        public override void RefreshFiles(ItemFilter filter)
        {
            DispatcherUtility.Invoke(delegate
            {
                if (filter is SearchFilter)
                {
                    CurrentItemFilter = filter;
                    RefreshFiles();
                }
                else
                {
                    throw new NotImplementedException(
                        "Non-search based filters are not supported by this data set type.");
                }
            });
        }

        /// <summary>
        /// Replaces the list with the given items and sends no request, then raises "Complete",
        /// which also clears IsBusy. Items must already be set.
        /// </summary>
        public override void RefreshFiles(List<FileListItem> files)
        {
            DispatcherUtility.Invoke(delegate
            {
                Items.ItemsCollection.Clear();
                foreach (FileListItem fileListItem in files)
                {
                    Items.ItemsCollection.Add(fileListItem);
                }

                Status_DataLoadedEvent("Complete", null);
            });
        }

        /// <summary>
        /// Example for a non-lite mask: StartRow 0, PageSize 50 and total 120 give 120 &gt; 50, so
        /// true; StartRow 100 gives 120 &gt; 150, so false. The lite check takes one off StartRow:
        /// StartRow 1, PageSize 50 and total 51 give 51 &gt; 50, so true.
        /// </summary>
        public override bool CanMoveNext()
        {
            SearchFilter filter = ((SearchFilter)CurrentItemFilter);
            if (filter.Mask.isLite == false)
            {
                return this.SearchTotalCount > filter.Mask.StartRow + filter.PageSize;
            }
            else
            {
                return this.SearchTotalCount > filter.Mask.StartRow - 1 + filter.PageSize;
            }
        }

        /// <summary>
        /// True whenever StartRow is not zero, including negative values.
        /// </summary>
        public override bool CanMovePrevious()
        {
            return ((SearchFilter)CurrentItemFilter).Mask.StartRow != 0;
        }

        public override bool SupportsPaging => true;

        protected override void Dispose(bool disposing)
        {
            // If you need thread safety, use a lock around these  
            // operations, as well as in your methods that use the resource. 
            if (_disposed == false)
            {
                if (disposing == true)
                {
                    try
                    {
                        // This waits at most one second for the shared ItemsLock. If it cannot be
                        // taken, managed cleanup and handler removal are skipped, but
                        // base.Dispose still runs.
                        if (Monitor.TryEnter(ItemsLock, 1000))
                        {
                            try
                            {
                                // Dispose managed resources.
                                Items?.ItemsCollection?.Clear();
                                // Clearing the fields and removing the handlers means a worker
                                // that is still running no longer calls back into this instance.
                                // The worker itself is not cancelled.
                                Items = null;
                                pageInfoStack = null;
                                this.Status.DataLoadedEvent -= Status_DataLoadedEvent;
                                if (bw != null)
                                {
                                    bw.DoWork -= bw_DoWork;
                                    bw.RunWorkerCompleted -= BackgroundWorker_RunWorkerCompleted;
                                }
                            }
                            catch (Exception exc)
                            {
                                DMFUtilities.Trace.WriteError($"Failed to dispose search list data. {exc}");
                            }
                            finally
                            {
                                Monitor.Exit(ItemsLock);
                            }
                        }
                    }
                    catch (Exception exc)
                    {
                        DMFUtilities.Trace.WriteError($"Failed to dispose search list data. {exc}");
                    }
                }

                // Call base class implementation.
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Takes the loaded items, the filter and SearchTotalCount once, at the start. The dialog's
        /// Hide button cancels the token. When CanMoveNext shows that there are results past the
        /// current page, every page is fetched again 500 rows at a time. Otherwise only the items
        /// already loaded are written.
        /// </summary>
        public async Task ExportSearchResultsToExcelFileAsync(string filePath)
        {
            using (var cancellationTokenSource = new CancellationTokenSource())
            {
                var availableItems = ((FileData)this).Items;
                var currentFilter = CurrentItemFilter as SearchFilter;
                var totalCount = SearchTotalCount;
                CancellationToken cancellationToken = cancellationTokenSource.Token;

                var operation = new OperationBuilder()
                    .WithWindowDisplayMode(OperationDisplayMode.VisibilityToggle)
                    .DisableCommandButtonWhile(OperationCommand.Hide, (s, e) => cancellationTokenSource.Cancel())
                    .WithOperationName(Resources.SearchExportExcelProgressDialogTitle, "TaskDialogWindow")
                    .WithAction(
                        async progress =>
                        {
                            if (this.CanMoveNext())
                            {
                                await Task.Run(() =>
                                    FetchAndWriteDataInBlocks(progress, availableItems.FieldNameMappings.Values,
                                    currentFilter, filePath, totalCount, 500, cancellationToken),
                                    cancellationToken
                                ).ConfigureAwait(false);
                            }
                            else
                            {
                                await Task.Run(() =>
                                    ExcelExportUtilities.WriteAvailableSearchResultItemsToExcel(
                                        progress, availableItems, currentFilter, filePath),
                                    cancellationToken
                                ).ConfigureAwait(false);
                            }
                        })
                    .Build();

                await operation.ExecuteAsync().ConfigureAwait(continueOnCapturedContext: false);
            }
        }

        /// <summary>
        /// Creates the workbook at filePath, writes the header row, streams the data rows after it
        /// and closes the sheet before the document is disposed.
        /// </summary>
        public static void FetchAndWriteDataInBlocks(
            IOperationProgress progress, ICollection<FileItemField> fieldValues, SearchFilter currentFilter,
            string filePath, long totalCount, int pageSize, CancellationToken cancellationToken)
        {
            using (var doc = SpreadsheetDocument.Create(filePath, SpreadsheetDocumentType.Workbook))
            {
                var workSheetPart = ExcelExportUtilities.InitializeExcelSheet(doc, out var openXmlWriter);
                var columns = ExcelExportUtilities.WriteColumnHeadersIntoFirstRow(openXmlWriter, fieldValues, currentFilter);

                FetchAndWriteSearchResults(openXmlWriter, progress, currentFilter, totalCount, pageSize, columns, cancellationToken);

                ExcelExportUtilities.CloseExcelSheet(openXmlWriter, doc, workSheetPart);
            }
        }

        /// <summary>
        /// Data starts on spreadsheet row 2, below the headers. Example: total 1200 with page size
        /// 500 sends requests at startRow 0, 500 and 1000, then stops at 1500. A total of exactly
        /// 1000 also sends a request at 1000. Cancellation is checked only between pages, and a
        /// null result passes null items to the writer.
        /// </summary>
        private static void FetchAndWriteSearchResults(OpenXmlWriter openXmlWriter, IOperationProgress progress, SearchFilter currentFilter, long totalCount, int pageSize, IList<string> columnNames, CancellationToken cancellationToken)
        {
            int startRow = 0;
            uint spreadsheetRow = 2;
            DMFUtilities.Trace.WriteInformation($"Starting to fetch and write {totalCount} search result items using page size: {pageSize}.");

            while (totalCount >= startRow && !cancellationToken.IsCancellationRequested)
            {
                var items = IssueSearchRequest(currentFilter, startRow, pageSize) as WorkerResults;
                spreadsheetRow = ExcelExportUtilities.WriteDataIntoExcelRows(openXmlWriter, progress, currentFilter, items?.Items, spreadsheetRow, columnNames);
                
                startRow += pageSize;
            }
        }

        /// <summary>
        /// Hides the information panel only for a search filter whose mask is not a scoped search.
        /// Other filters and scoped searches leave the panel as it is.
        /// </summary>
        internal override void UpdateInfoPanelState(IInputElement element)
        {
            if (!(this.CurrentItemFilter is SearchFilter filter) || filter.Mask.IsScopedSearch)
            {
                return;
            }

            element.RaiseEvent(new RoutedEventArgs(Events.InformationPanelEvents.HideEvent, this));
        }
    }
}
