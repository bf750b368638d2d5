/*
 * Lets the user search a site tree and pick one result, whose URL the caller reads after the
 * window hides. Search types come from custom XML held in a static shared by all instances, or
 * from four built-in types; the XML can come from a file in the install folder, from supplied
 * configuration data or from the server's configuration. The server major version, read in the
 * constructor, chooses the path. Above 14, a keyword query is built from the selected types and
 * title terms and paged by start row; otherwise the raw text is sent with a library flag. The
 * search command resets paging and stores the built query for the next and previous commands, and
 * a BackgroundWorker fetches results and refills the bound collection. Option and type selections
 * and column widths are restored from the registry on construction and saved on closing.
 */
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Controls;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using ServiceProxy = RallaVik.DMF.ServiceProxy;
using ServiceTypes = RallaVik.DMF.ServiceTypes;
using System.Collections.ObjectModel;
using XmlSerializer = System.Xml.Serialization.XmlSerializer;
using System.Xml.Linq;
using System.IO;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Diagnostics;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using FormCommands = RallaVik.DMF.WPFExtensions.Commands.FormCommands;
using SearchSiteTreeCommands = RallaVik.DMF.WPFExtensions.Commands.SearchSiteTreeCommands;
using RallaVik.DMF.ServiceProxy;
using System.Xml.Serialization;

namespace RallaVik.DMF.WPFExtensions.Dialogs
{
    /// <summary>
    /// Interaction logic for SearchSiteTree.xaml
    /// </summary>
    public partial class SearchSiteTree
    {
        private bool _searchInProgress;
        /// <summary>
        /// Server name passed to every search request; set only by the parameterized constructor.
        /// </summary>
        private readonly string _server;
        /// <summary>
        /// Site used to read the server major version and to build favourite items.
        /// </summary>
        private readonly string _site;
        /// <summary>
        /// Page size for paging: the start row moves by this amount, and the next-page test and the
        /// count label compare against it.
        /// </summary>
        private const int NumberOfSearchResultsPerPage = 100;
        /// <summary>
        /// Registry value names for the three option checkboxes; each search type is stored beside
        /// them under its own Text.
        /// </summary>
        private const string SearchAnyWordKey = "SearchAnyWord";
        private const string SearchSubSetKey = "SearchSubSet";
        private const string IncludeDocLibsKey = "IncludeDocLibs";
        /// <summary>
        /// Registry paths for saved column widths and for the last search's checkbox and type
        /// selections.
        /// </summary>
        private const string SearchSiteTreeRegistryKey = @"Preferences\SearchSiteTree\Columns";
        private const string SearchSiteTreeLastSearchRegistryKey = @"Preferences\SearchSiteTree\LastSearch";

        /// <summary>
        /// Major server version read in the parameterized constructor; above 14 selects the keyword
        /// path with paging, otherwise the plain-text path. Set to 14 when that constructor fails.
        /// </summary>
        public int ServerVersion { get; private set; }
         /// <summary>
         /// Bound through DataContext; cleared and refilled on every completed search.
         /// </summary>
         public ObservableCollection<SiteSearchResult> SearchResults { get; set; }
        /// <summary>
        /// URL of the chosen result, read by the caller after the dialog hides; set empty on
        /// Cancel.
        /// </summary>
        public string URL { get; private set; }
        /// <summary>
        /// True when OK chose the result, false when Show Location did.
        /// </summary>
        public bool SelectItemOnNavigation { get; private set; }
        public ServiceTypes.Server CurrentServer { get; private set; }
        /// <summary>
        /// Zero-based row of the first result on the current page; the paging commands move it by
        /// whole pages.
        /// </summary>
        public int CurrentStartRow { get; set; }
        /// <summary>
        /// Query sent by the last search; the paging commands resend it with a new start row.
        /// </summary>
        public string CurrentQueryText { get; set; }
        /// <summary>
        /// Total hits reported by the last completed search; drives the next-page test and the
        /// count label.
        /// </summary>
        public int CurrentTotalRows { get; set; }
        /// <summary>
        /// Set once a favourite is added, so the caller can tell that its favourites changed.
        /// </summary>
        public bool FavouritesNeedUpdate { get; private set; }
        /// <summary>
        /// Selectable search types with their query fragments; filled only on the above-14 path,
        /// otherwise left null.
        /// </summary>
        public ObservableCollection<SearchType> SearchTypes { get; private set; }
        /// <summary>
        /// Static, so one definition is shared by every instance; the parameterized constructor may
        /// replace it or set it to null, and a null value makes the next construction reload it
        /// from the install folder file.
        /// </summary>
        public static SearchTypes CustomSearchTypes { get; set; }

        /// <summary>
        /// Returns the full path of searchsitetreetypes.xml in the install location when the file
        /// exists, or an empty string when it is missing or the lookup throws; callers treat a
        /// blank result as no file.
        /// </summary>
        private static string GetSearchSiteTreeTypesFilePath()
        {
            try
            {
                string searchSiteTreeTypesFilePath = Path.Combine(DMFUtilities.ReflectionHelper.GetDmsInstallLocation(), "searchsitetreetypes.xml");
                return File.Exists(searchSiteTreeTypesFilePath)
                    ? searchSiteTreeTypesFilePath
                    : string.Empty;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteInformation($"Adding search types from custom xml file failed. {ex}");
                return string.Empty;
            }
        }

        /// <summary>
        /// Deserializes the install folder file into CustomSearchTypes and returns true. It returns
        /// false, leaving CustomSearchTypes unchanged, when no file is found or when reading or
        /// deserializing fails; the failure is only traced.
        /// </summary>
        public static bool LoadCustomSearchData()
        {
            try
            {
                string searchSiteTreeTypesFilePath = GetSearchSiteTreeTypesFilePath();

                if (string.IsNullOrWhiteSpace(searchSiteTreeTypesFilePath))
                {
                    return false;
                }

                // The whole file must deserialize as one SearchTypes object; a mismatched root
                // throws and ends in the catch.
                XmlSerializer s = new XmlSerializer(typeof(SearchTypes));
                using (var stream = File.Open(searchSiteTreeTypesFilePath, FileMode.Open, FileAccess.Read))
                {
                    CustomSearchTypes = (SearchTypes)s.Deserialize(stream);
                }
                    return true;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteInformation($"Adding search types from custom xml file failed. {ex}");
                return false;
            }
        }

        /// <summary>
        /// Runs one search at a time off the UI thread. Its handlers are attached on Loaded, and
        /// the CanExecute checks test IsBusy because RunWorkerAsync rejects a second start while a
        /// run is in progress.
        /// </summary>
        private readonly BackgroundWorker _searchWorker = new BackgroundWorker();

        /// <summary>
        /// Read once from settings when the dialog is created; when it is false the favourite
        /// command stays disabled.
        /// </summary>
        public bool AreFavoritesEnabled { get; } = !DMFUtilities.DMFSettings.Current.DisableAddFavoritesInSearchSiteTree.Value;

        /// <summary>
        /// Sets up everything that needs no server: localized labels, command bindings, saved
        /// options and column widths. Search types are not known yet, so only the checkbox
        /// preferences can be restored here; the server constructor chains to this one and fills in
        /// the rest.
        /// </summary>
        public SearchSiteTree()
        {
            InitializeComponent();
            WindowHelper.InitializePlacement(this);

            FavouritesNeedUpdate = false;

            // Only the first instance reads the file, or one created after the static was cleared.
            if (CustomSearchTypes == null)
            {
                LoadCustomSearchData();
            }

            SearchResults = new ObservableCollection<SiteSearchResult>();

            // Binds the XAML to this instance so SearchResults and SearchTypes can be shown.
            DataContext = this;
            
            //Apply resources
            OK.Content = DMFUtilities.DMFLanguageCentre.P80_OKAccept();
            Cancel.Content = DMFUtilities.DMFLanguageCentre.P81_Cancel();
            Search.Content = DMFUtilities.DMFLanguageCentre.P258_MySearching();
            gbSearch.Header = DMFUtilities.DMFLanguageCentre.P258_MySearching();
            this.chkIncludeDocLibs.Content = DMFUtilities.DMFLanguageCentre._IncludeDocLibs();
            this.chkSearchSubset.Content = Application.Current.Resources["_DMF_WholeTextOnly"].ToString();
            this.chkSearchAnyWord.Content = Application.Current.Resources["_DMF__AnyWords"].ToString();
            Title = Application.Current.Resources["_DMF_P148_SearchSiteTree"].ToString();
            OptionsGroup.Header = Application.Current.Resources["_DMF__Options"].ToString();
            IncludeGroup.Header = Application.Current.Resources["_DMF_Include"].ToString();
            this.ShowLocation.Content = Application.Current.Resources["_DMF_ShowLocation"].ToString();
            this.chkIncludeDocLibs.IsChecked = DMFUtilities.DMFRegistryInterface.GetTreeSearchDocLibCheck();
            this.gbResults.Header = DMFUtilities.DMFLanguageCentre.P116_Results().Replace("&","");
            
                
            //Bind the okay, next, previous, search and commands
            var okBinding = new CommandBinding { Command = FormCommands.OK };
            okBinding.CanExecute += okBinding_CanExecute;
            okBinding.Executed += okBinding_Executed;
            CommandBindings.Add(okBinding);

            var previousBinding = new CommandBinding {Command = Commands.ListDataCommands.MovePrevious};
            previousBinding.Executed += movePrevious_Executed;
            previousBinding.CanExecute += movePrevious_CanExecute;
            CommandBindings.Add(previousBinding);
            
            var nextBinding = new CommandBinding { Command = Commands.ListDataCommands.MoveNext };
            nextBinding.Executed += moveNextBinding_Executed;
            nextBinding.CanExecute += moveNextBinding_CanExecute;
            CommandBindings.Add(nextBinding);

            var searchBinding = new CommandBinding { Command = FormCommands.Search };
            searchBinding.Executed += SearchBinding_Executed;
            searchBinding.CanExecute += SearchBinding_CanExecute;
            CommandBindings.Add(searchBinding);

            var showLocatione = new CommandBinding { Command = FormCommands.ShowLocation };
            showLocatione.Executed += showLocationBinding_Executed;
            showLocatione.CanExecute += showLocationBinding_CanExecute;
            CommandBindings.Add(showLocatione);

            var addToFavouritesBinding = new CommandBinding { Command = SearchSiteTreeCommands.AddToFavouritesCommand };
            addToFavouritesBinding.Executed += addToFavouritesBinding_Executed;
            addToFavouritesBinding.CanExecute += addToFavouritesBinding_CanExecute;
            CommandBindings.Add(addToFavouritesBinding);
            
            // The worker handlers are attached when the window loads, not in the constructor.
            Loaded += SearchSiteTree_Loaded;

            //Initialise progress spinner
            ProgressSpinner.Visibility = Visibility.Collapsed;
            NoResults.Visibility = Visibility.Collapsed;

            //Initialise paging values before any searches are done
            CurrentStartRow = 0;

            // SearchTypes is still null at this point, so only the three checkbox values are
            // applied.
            LoadSearchPreferencesFromRegistry();

           // Attempt to load any saved column widths from registry
            List<string> columnNames = new List<string>();
            // Collects each column's header text so the registry can be asked for one width per
            // header.
            foreach (GridViewColumn column in gvSearchResults.Columns)
            {
                string columnName = column?.Header.ToString();

                if (!string.IsNullOrEmpty(columnName))
                {
                    columnNames.Add(columnName);
                }
            }

            // Returns stored values keyed by header text; a header with no stored value is absent
            // and keeps its XAML width.
            var columnWidths = DMFUtilities.DMFRegistryInterface.GetRegistryKeys(SearchSiteTreeRegistryKey, columnNames);

            foreach (GridViewColumn column in this.gvSearchResults.Columns)
            {
                string columnName = column?.Header.ToString();

                if (string.IsNullOrEmpty(columnName) || !columnWidths.ContainsKey(columnName))
                {
                    continue;
                }

                var columnWidth = columnWidths[columnName];

                // Widths are stored as invariant integers. An unparsable, zero or negative value
                // is ignored: "0" or "abc" leaves the column alone, while "150" sets it to 150.
                if (!string.IsNullOrWhiteSpace(columnWidth) &&
                    int.TryParse(columnWidth, NumberStyles.Any, CultureInfo.InvariantCulture,
                        out int width))
                {
                    if (width > 0)
                    {
                        column.Width = width;
                    }
                }
            }

            // Cancel and the selection handlers call Hide, so these registry saves run only when
            // the window is actually closed.
            Closing += SearchSiteTree_Closing;
        }

        /// <summary>
        /// Chains to the parameterless constructor, then sets up for one server in order: refresh
        /// capabilities, resolve the custom search types, read the major version and show the
        /// controls for the matching path. Any failure in these steps, including invalid
        /// configuration rethrown as ArgumentException, drops to the catch and its version 14
        /// behaviour.
        /// </summary>
        public SearchSiteTree(string server, string site, XDocument configurationData, ServiceTypes.Server currentServer) : this()
        {
            _server = server;
            _site = site;
            CurrentServer = currentServer;
            try
            {
                // Convert.ToBoolean of a null IsLite gives false, so a server with no Lite flag
                // counts as non-Lite, the same as GetValueOrDefault below.
                if (!Convert.ToBoolean(currentServer.IsLite))
                {
                    var dmfSericeClient = new ServiceProxy.DMFServiceClient(server, currentServer);
                    currentServer.EnsureServerCapabilities(dmfSericeClient.GetServerConfig(), true);
                }
                
                //Configuration data was supplied, so use it over the local xml file.
                if (configurationData != null)
                {
                    try
                    {
                        XmlSerializer s = new XmlSerializer(typeof(SearchTypes));
                        // CreateReader feeds the supplied XDocument straight to the serializer.
                        CustomSearchTypes = (SearchTypes)s.Deserialize(configurationData.CreateReader());
                    }
                    catch (Exception serverConfigException)
                    {
                        // Invalid configuration becomes an ArgumentException, which the outer
                        // catch turns into the version 14 fallback.
                        throw new ArgumentException("Configuration data is not valid. ", serverConfigException); }
                }

               
                //Retrieve the server side configuration
                if (!currentServer.IsLite.GetValueOrDefault())
                {
                    try
                    {
                        // For non-Lite servers the server configuration replaces both the file and
                        // configurationData. Its CustomSearchSiteTreeDefinition element holds the
                        // SearchTypes XML as text, which is parsed and deserialized; when that
                        // element is absent, CustomSearchTypes becomes null and the defaults are
                        // used.
                        XDocument xmlDocument =
                            XDocument.Parse(new ServiceProxy.DMFServiceClient(server, currentServer).GetServerConfig()
                                .OuterXml);
                        XmlSerializer s = new XmlSerializer(typeof(SearchTypes));
                        if (xmlDocument.Descendants("CustomSearchSiteTreeDefinition").FirstOrDefault() != null)
                        {
                            CustomSearchTypes = (SearchTypes)s.Deserialize(XDocument
                                .Parse(xmlDocument.Descendants("CustomSearchSiteTreeDefinition").FirstOrDefault()
                                    .Value).CreateReader());
                        }
                        else
                        {
                            CustomSearchTypes = null;
                        }
                    }
                    catch (Exception serverConfigException)
                    {
                        throw new ArgumentException(
                            "Server side search site tree configuration data is not valid. ",
                            serverConfigException);
                    }
                }

                // The version is assigned inside the channel callback, before the trace below
                // reads it.
                ServiceProxy.LocalServiceClient.LocalServiceNoCallback.RunOnChannel((ILocalDMFServiceNoCallBack proxy) =>
                 {
                     this.ServerVersion = proxy.GetServerMajorVersion(site);
                 });
                DMFUtilities.Trace.WriteInformation("SearchSiteTree - Server version: "+ this.ServerVersion);
                if (this.ServerVersion > 14) { 

                    //CUSTOM SEARCH CODE
                    //Try to load custom types - if none/or an error occurs add the default/ hard coded types.
                    if (CustomSearchTypes != null)
                    {
                        // Copies the custom types into a new collection and applies the custom
                        // title and label; if anything throws, such as a null Types list, the four
                        // defaults are used instead.
                        try
                        {
                            this.SearchTypes = new ObservableCollection<SearchType>();

                            foreach (SearchType type in CustomSearchTypes.Types)
                            {
                                this.SearchTypes.Add(type);
                            }
                            
                            Title = CustomSearchTypes.Title;
                            gbSearch.Header = CustomSearchTypes.Label;
                        }
                        catch (Exception ex)

                        {
                            DMFUtilities.Trace.WriteInformation(
                                "Adding search types from custom xml file failed. " + ex.ToString());
                            AddDefaultTypes();
                        }
                    }
                    else
                    {
                       AddDefaultTypes();
                    }

                    // Set our UI elements
                    OptionsGroup.Visibility = Visibility.Visible;
                    IncludeGroup.Visibility = Visibility.Visible;
                    // Library inclusion is not offered on this path; the keyword path always sends
                    // false for it.
                    chkIncludeDocLibs.Visibility = Visibility.Collapsed;
                    
                    // A single search type hides the type group, leaving that type's Selected
                    // value as loaded.
                    if (SearchTypes.Count == 1)
                    {
                        IncludeGroup.Visibility = Visibility.Collapsed;
                    }

                    // Runs again now that SearchTypes exists, so each type's saved selection is
                    // restored along with the checkboxes.
                    LoadSearchPreferencesFromRegistry();
                }
                else
                {
                    // Sharepoint 2010 search.
                    OptionsGroup.Visibility = Visibility.Collapsed;
                    IncludeGroup.Visibility = Visibility.Collapsed;
                    chkIncludeDocLibs.Visibility = Visibility.Visible;
              
                }
            }
            catch (Exception ex)
            {
                // Forces the version 14 path for searching and paging; OptionsGroup keeps whatever
                // visibility it had before the failure.
                this.ServerVersion = 14;
                DMFUtilities.Trace.WriteInformation(
               "Error in constructor, defaulting to 2010 behaviour. " + ex.ToString());
                IncludeGroup.Visibility = Visibility.Collapsed;
                chkIncludeDocLibs.Visibility = Visibility.Visible;
            }
        }


        /// <summary>
        /// Both saves share one try, so a failure while saving widths also skips saving the search
        /// preferences; either failure is only traced.
        /// </summary>
        private void SearchSiteTree_Closing(object sender, CancelEventArgs e)
        {
            try
            {
                SaveColumnWidthsToRegistry();
                SaveSearchPreferencesToRegistry();
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning($"Failed to set Search Site Tree dialog preferences - {ex}");
            }
        }

        /// <summary>
        /// Allows the next page when the worker is idle and rows remain past the current page. With
        /// 250 total rows, start 0 gives 100 &lt; 250 and start 100 gives 200 &lt; 250, both
        /// allowed, while start 200 gives 300, which is refused.
        /// </summary>
        private void moveNextBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            try
            {
                if (!_searchWorker.IsBusy && ((CurrentStartRow == 0 && CurrentTotalRows > NumberOfSearchResultsPerPage) || CurrentStartRow + NumberOfSearchResultsPerPage < CurrentTotalRows))
                {
                    e.CanExecute = true;
                }
                else
                {
                    DMFUtilities.Trace.WriteInformation($"Search site tree - moveNextBinding_CanExecute returned false. SearchInProgress: {_searchInProgress}, CurrentStartRow : {CurrentStartRow}, CurrentTotalRows: {CurrentTotalRows}");
                    e.CanExecute = false;
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Failed to set CanExecute on Move Next command. {ex}");
                e.CanExecute = false;
            }
        }

        /// <summary>
        /// WPF re-queries this check; an exception disables the command instead of propagating.
        /// </summary>
        private void movePrevious_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            try
            {
                // Previous is offered whenever the window is past the first page and no search runs.
                e.CanExecute = !_searchWorker.IsBusy && CurrentStartRow != 0;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Failed to set CanExecute on Move Previous command. {ex}");
                e.CanExecute = false;
            }
        }

        /// <summary>
        /// Above 14 and at 14, the start row moves forward one page and the stored query is resent;
        /// above 14 always sends false for libraries, while 14 reads the checkbox. Below 14, the
        /// current box text is sent again with no start row, so the same unpaged search repeats.
        /// </summary>
        private void moveNextBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            _searchInProgress = true;
            if (this.ServerVersion > 14)
            {
                CurrentStartRow += NumberOfSearchResultsPerPage;
                _searchWorker.RunWorkerAsync(new SearchEventArgs(_server, CurrentQueryText, false, CurrentStartRow));
            }
            else
            {
                if (ServerVersion == 14)

                {
                    bool search2013Libs = false;
                    if (chkIncludeDocLibs.IsChecked != null)
                    {
                        search2013Libs = (bool) chkIncludeDocLibs.IsChecked;
                    }

                    // The row is advanced before the worker starts so the request and the count
                    // label use the new page; it is not moved back if the search fails.
                    CurrentStartRow += NumberOfSearchResultsPerPage;
                    _searchWorker.RunWorkerAsync(new SearchEventArgs(_server, CurrentQueryText, search2013Libs, CurrentStartRow));
                }
                else
                {
                    bool includeDocLibs = false;
                    if (chkIncludeDocLibs.IsChecked != null)
                    {
                        includeDocLibs = (bool)chkIncludeDocLibs.IsChecked;
                    }

                    _searchWorker.RunWorkerAsync(new SearchEventArgs(_server, Query.Text, includeDocLibs));
                }
            }
        }

        /// <summary>
        /// Mirror of the next-page handler, moving the start row back one page; on the paged paths
        /// its CanExecute check refuses row 0, so the row never goes below zero.
        /// </summary>
        private void movePrevious_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            _searchInProgress = true;
            if (this.ServerVersion > 14)
            {
                CurrentStartRow -= NumberOfSearchResultsPerPage;
                _searchWorker.RunWorkerAsync(new SearchEventArgs(_server, CurrentQueryText, false, CurrentStartRow));
            }
            else
            {
                if (ServerVersion == 14)

                {
                    bool search2013Libs = false;
                    if (chkIncludeDocLibs.IsChecked != null)
                    {
                        search2013Libs = (bool) chkIncludeDocLibs.IsChecked;
                    }

                    CurrentStartRow -= NumberOfSearchResultsPerPage;
                    _searchWorker.RunWorkerAsync(new SearchEventArgs(_server, CurrentQueryText, search2013Libs, CurrentStartRow));
                }
                else
                {
                    bool includeDocLibs = false;
                    if (chkIncludeDocLibs.IsChecked != null)
                    {
                        includeDocLibs = (bool)chkIncludeDocLibs.IsChecked;
                    }

                    _searchWorker.RunWorkerAsync(new SearchEventArgs(_server, Query.Text, includeDocLibs));
                }
            }
        }

        /// <summary>
        /// Until this runs the worker has no DoWork or completion handler, so the handlers must be
        /// in place before any search command can produce results.
        /// </summary>
        private void SearchSiteTree_Loaded(object sender, RoutedEventArgs e)
        {
            Query.Focus();
            _searchWorker.DoWork += searchWorker_DoWork;
            _searchWorker.RunWorkerCompleted += searchWorker_RunWorkerCompleted;
        }

        /// <summary>
        /// Runs on the UI thread after DoWork. A null result from a failed search, or an error
        /// carried in the result, makes the cast or the Results access throw; the catch then shows
        /// the no-results label, with the list already cleared and the paging panel and count left
        /// as they were.
        /// </summary>
        private void searchWorker_RunWorkerCompleted(object sender,
            RunWorkerCompletedEventArgs e)
        {
            //Hide the spinner
            ProgressSpinner.Visibility = Visibility.Collapsed;

            try
            {
               
                //Refresh our command states
                CommandManager.InvalidateRequerySuggested();
                SearchResults.Clear();
                DMFUtilities.Trace.WriteInformation("SearchSiteTree - searchWorker_RunWorkerCompleted - Server version: " + this.ServerVersion);
                // Version 14 and above keep TotalRows for paging; below 14 the results are listed
                // without any paging state.
                if (this.ServerVersion >= 14)
                {
                    foreach (SiteSearchResult result in ((SearchResults)e.Result).Results)
                    {
                        if (result != null)
                        {
                            // Removes line breaks from titles so each row shows on one line; a
                            // null title throws and ends in the catch below.
                            result.Title = result.Title.Replace("\r\n", "").Trim();
                            SearchResults.Add(result);
                        }
                    }

                    CurrentTotalRows = ((SearchResults)e.Result).TotalRows;
                    DMFUtilities.Trace.WriteInformation("SearchSiteTree - searchWorker_RunWorkerCompleted - CurrentTotalRows: " + CurrentTotalRows);
                    // Paging controls appear only when the server reported at least one hit.
                    this.PagingPanel.Visibility = CurrentTotalRows>0 ? Visibility.Visible : Visibility.Collapsed;
                }
                else

                {
                    foreach (SiteSearchResult result in ((SearchResults)e.Result).Results)
                    {
                        if (result != null)
                        {
                            SearchResults.Add(result);
                        }
                    }
                }

                //Check our results count and modify interface accordingly
                if (SearchResults.Count == 0)
                {
                    NoResults.Content = DMFUtilities.DMFLanguageCentre.noSearchResults();
                    NoResults.Visibility = Visibility.Visible;
                    ItemCountLabel.Visibility = Visibility.Collapsed;
                }
                else
                {
                    NoResults.Visibility = Visibility.Collapsed;
                    ItemCountLabel.Visibility = Visibility.Visible;
                    ItemCountLabel.Content = GetItemCountLabelContent();
                }
            }
            catch (Exception)
            {
                NoResults.Content = DMFUtilities.DMFLanguageCentre.noSearchResults();
                NoResults.Visibility = Visibility.Visible;
            }
            finally
            {
                _searchInProgress = false;
            }
        }

        /// <summary>
        /// Label for the shown range as one-based first and last rows, with the end capped at the
        /// total: start 0 with 40 rows gives "1-40", and start 100 with 150 rows gives "101-150".
        /// </summary>
        private string GetItemCountLabelContent()
        {
            int start = CurrentStartRow + 1;
            int end = CurrentStartRow + NumberOfSearchResultsPerPage;

            if (end > CurrentTotalRows)
            {
                end = CurrentTotalRows;
            }
            
            return $"{start}-{end}";
        }

        /// <summary>
        /// Runs on the worker thread and reads only the SearchEventArgs and ServerVersion, touching
        /// no controls. Above 14 it calls the advanced paged search with the built query; otherwise
        /// it calls the paged plain search with the library flag. Both report the total through an
        /// out parameter.
        /// </summary>
        private void searchWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            List<SiteSearchResult> results = null;
            try
            {
                DMFUtilities.Trace.WriteInformation(
                    "Search Site Tree. Searching \"" + ((SearchEventArgs) e.Argument).Server + "\" using query \"" + ((SearchEventArgs) e.Argument).QueryText + "\"");
                int totalRows = 0;
                if (this.ServerVersion > 14)
                {
                    ServiceProxy.LocalServiceClient.LocalServiceNoCallback.RunOnChannel((ILocalDMFServiceNoCallBack proxy) =>
                        results = proxy.AdvancedSearchSiteTree(
                            ((SearchEventArgs)e.Argument).Server,
                            ((SearchEventArgs)e.Argument).QueryText,
                            ((SearchEventArgs)e.Argument).StartRow, out totalRows));
                    e.Result = new SearchResults(results, totalRows);
                }
                else
                {
                    ServiceProxy.LocalServiceClient.LocalServiceNoCallback.RunOnChannel((ILocalDMFServiceNoCallBack proxy) =>
                        results = proxy.SearchSiteTreePaged(
                            ((SearchEventArgs)e.Argument).Server,
                            ((SearchEventArgs)e.Argument).QueryText,
                            ((SearchEventArgs)e.Argument).IncludeLibs,
                            ((SearchEventArgs)e.Argument).StartRow, out totalRows));
                    e.Result = new SearchResults(results, totalRows);
                }
            }
            catch (Exception ex)
            {
                // Only a failure whose message contains this SOAPAction text triggers the unpaged
                // retry. If the retry itself throws, the error leaves DoWork and surfaces when the
                // completion handler reads Result. Any other failure leaves Result null.
                if (ex.Message.Contains("Server did not recognize the value of HTTP Header SOAPAction"))
                {
                    // Server is Sharepoint 2010. Fall back to non-paged search.
                    DMFUtilities.Trace.WriteError($"Search site tree with paging failed - server version too old. Falling back to non-paged version.{ex}");

                    ServiceProxy.LocalServiceClient.LocalServiceNoCallback.RunOnChannel((ILocalDMFServiceNoCallBack proxy) =>
                        results = proxy.SearchSiteTree(
                            ((SearchEventArgs)e.Argument).Server,
                            ((SearchEventArgs)e.Argument).QueryText,
                            ((SearchEventArgs)e.Argument).IncludeLibs));
                    // The unpaged results are treated as one set whose total equals its count.
                    e.Result = new SearchResults(results, results.Count);
                }
                else
                {
                    DMFUtilities.Trace.WriteError($"Search site tree failed to return any results. {ex}");
                    e.Result = null;
                }
            }
        }

        /// <summary>
        /// Four built-in types, each with a localized name and a keyword query fragment, all
        /// created with true as the third argument.
        /// </summary>
        private void AddDefaultTypes()
        {
            // No custom types - add these defaults.
            this.SearchTypes = new ObservableCollection<SearchType>();
            this.SearchTypes.Add(new SearchType(DMFUtilities.DMFLanguageCentre._Sites(), "contentclass:STS_Site OR contentclass:STS_Web", true));
            this.SearchTypes.Add(new SearchType(DMFUtilities.DMFLanguageCentre.Libraries(), "(contentclass:STS_List_DocumentLibrary OR contentclass:STS_List_PictureLibrary)", true));
            this.SearchTypes.Add(new SearchType(DMFUtilities.DMFLanguageCentre.Folders(), "(ContentTypeID:0x0120* AND (NOT ContentTypeID:0x0120D520*))", true));
            this.SearchTypes.Add(new SearchType(DMFUtilities.DMFLanguageCentre.DocumentSets(), "ContentTypeID:0x0120D520*", true));
        }

        #region Commands

        private void okBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            SetURLAndHideDialog(true);
        }

        /// <summary>
        /// OK and Show Location are enabled only while a result row is selected.
        /// </summary>
        private void okBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = IsItemSelected();
        }

        private void showLocationBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            SetURLAndHideDialog(false);
        }

        private void showLocationBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = IsItemSelected();
        }

        /// <summary>
        /// Copies the selected row's URL and the navigation flag for the caller and sets
        /// DialogResult true, or false when nothing is selected, then hides the window.
        /// </summary>
        private void SetURLAndHideDialog(bool selectItemOnNavigation)
        {
            if (IsItemSelected())
            {
                URL = ((SiteSearchResult) Results.SelectedItem).URL;
                SelectItemOnNavigation = selectItemOnNavigation;
                DialogResult = true;
            }
            else
                DialogResult = false;
            Hide();
        }

        private bool IsItemSelected()
        {
            return Results.SelectedItem != null;
        }

        /// <summary>
        /// Enabled only when favourites are allowed and exactly one selected result is not yet a
        /// favourite; no selection or several selected rows disable it.
        /// </summary>
        private void addToFavouritesBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            if (!this.AreFavoritesEnabled)
            {
                e.CanExecute = false;
                return;
            }

            if (this.Results.SelectedItems.Count > 1)
            {
                e.CanExecute = false;
                return;
            }

            if (this.Results.SelectedItems.Count == 1)
            {
                if (!((SiteSearchResult) this.Results.SelectedItems[0]).IsFavourite)
                {
                    e.CanExecute = true;
                }
                else
                {
                    e.CanExecute = false;
                }

                return;
            }

            e.CanExecute = false;
        }

        /// <summary>
        /// Builds a favourite item for the selected result through the local service, then has the
        /// user confirm it in the AddFavourite dialog. A null item shows a generic error and stops.
        /// On confirmation the row is marked as a favourite, which disables the command for it, and
        /// FavouritesNeedUpdate is set for the caller. The dialog is closed and disposed however
        /// the method exits.
        /// </summary>
        private void addToFavouritesBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            if (!this.AreFavoritesEnabled)
            {
                return;
            }

            AddFavourite messageForm = null;
            TreeItemVM itemToAdd = null;
            ServiceProxy.LocalServiceClient.LocalServiceNoCallback.RunOnChannel((ILocalDMFServiceNoCallBack proxy) =>
            {
                // Only the first selected item is used; CanExecute has already ensured there is
                // exactly one.
                itemToAdd = proxy.CreateSearchSiteTreeFavouriteItemVM(this.Results.SelectedItems[0] as SiteSearchResult, this._site, this.CurrentServer);
            });

            try
            {
                if (itemToAdd == null)
                {
                    DMFUtilities.DMFMessageBox.ShowError();
                    return;
                }

                messageForm = new AddFavourite(itemToAdd)
                {
                    FavouriteOperation = FavouriteOperation.Add
                };
                
                messageForm.ShowDialog();
                
                // DialogResult is nullable, so only an explicit true counts as confirmation.
                if (messageForm.DialogResult != null && (bool) messageForm.DialogResult)
                {
                    this.FavouritesNeedUpdate = true;
                    ((SiteSearchResult) this.Results.SelectedItems[0]).IsFavourite = true;
                }
            }
            finally
            {
                if (messageForm != null)
                {
                    messageForm.Close();
                    messageForm.Dispose();
                }
            }
        }

        /// <summary>
        /// On the keyword path at least one type must be selected, since the type fragments form
        /// the query; otherwise search is always allowed.
        /// </summary>
        private void SearchBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            if (SearchTypes!=null && this.ServerVersion>14)
            {
                e.CanExecute = SearchTypes.Any(t => t.Selected);
            }
            else
            {
                e.CanExecute = true;
            }
        }

        /// <summary>
        /// Starts a new search from page one. It resets paging, clears old results, shows the
        /// spinner, builds the query, stores it in CurrentQueryText for the paging commands and
        /// starts the worker. Any exception while building or starting is only traced.
        /// </summary>
        private void SearchBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
           
            try
            {
                _searchInProgress = true;
                CurrentStartRow =  0;
                CurrentTotalRows = 0;
                NoResults.Visibility = Visibility.Collapsed;
                SearchResults.Clear();
                ProgressSpinner.Visibility = Visibility.Visible;
                // Only the plain-text path at 14 or below uses this flag.
                bool includeDocLibs = false;
                if (chkIncludeDocLibs.IsChecked != null)
                {
                    includeDocLibs = (bool)chkIncludeDocLibs.IsChecked;
                }

                List<string> queryList = new List<string>();
                // Keyword path: the selected type fragments are ORed together and, when text is
                // given, ANDed with title terms. With whole-text-only checked the text matches as
                // written; unchecked, a * is appended for a prefix match.
                if (this.ServerVersion > 14)
                {
                    string searchString;
                    if (SearchTypes.Any(t => t.Selected))
                    {
                        // Collects the query fragment of each selected type, in collection order.
                        foreach (var type in SearchTypes.Where(t=>t.Selected))
                        {
                            queryList.Add(type.Query);
                        }

                        // Blank text searches by type only; for example, two selected types A and
                        // B give (A OR B).
                        if (string.IsNullOrEmpty(Query.Text.Trim()))
                        {
                            searchString = "(" + queryList
                                               .Aggregate((i, j) => i + " OR " + j) + ")";
                        }
                        else
                        {
                            // Any word splits on spaces and ORs one title term per word.
                            // Otherwise the whole text is one term.
                            if (chkSearchAnyWord.IsChecked.GetValueOrDefault())
                            {
                                // Separate with OR
                                List<string> areaQuery = new List<string>();
                                // With types A and B, the text 'annual report', whole text
                                // unchecked and no custom property, this builds (A OR B) AND
                                // (Title:"annual*" OR Title:"report*"). Empty entries from
                                // repeated spaces are dropped.
                                foreach (string query in Query.Text.Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                                {
                                    // A configured custom title property replaces Title only when
                                    // the server type matches GetServerType(6) and the server is
                                    // Lite; in every other case Title is used.
                                    if (!string.IsNullOrEmpty(
                                        DMFUtilities.DMFSettings.Current.CustomTitleManagedProperty.Value) &&
                                        CurrentServer.ServerType.Id == ServiceTypes.ServerType.GetServerType(6).Id)
                                    {
                                        if (CurrentServer.IsLite.GetValueOrDefault())
                                        {
                                            areaQuery.Add(chkSearchSubset.IsChecked.GetValueOrDefault()
                                                ? DMFUtilities.DMFSettings.Current.CustomTitleManagedProperty.Value +
                                                  ":\"" + query + "\""
                                                : DMFUtilities.DMFSettings.Current.CustomTitleManagedProperty.Value +
                                                  ":\"" + query + "*" + "\"");
                                            continue;
                                        }
                                    }

                                    areaQuery.Add(chkSearchSubset.IsChecked.GetValueOrDefault()
                                        ? "Title:\"" + query + "\""
                                        : "Title:\"" + query + "*" + "\"");
                                }

                                string areaQueries = string.Join(" OR ", areaQuery);

                                searchString = "(" + queryList
                                                   .Aggregate((i, j) => i + " OR " + j) +
                                               ") AND (" + areaQueries + ")";
                            }
                            else
                            {
                                // The same choice of property applies to the whole text, which is
                                // used as typed and not trimmed. For example, with A selected and
                                // whole text checked, 'annual report' gives (A) AND (Title:"annual
                                // report").
                                if (DMFUtilities.DMFSettings.Current.CustomTitleManagedProperty != null && !string.IsNullOrEmpty(
                                    DMFUtilities.DMFSettings.Current.CustomTitleManagedProperty.Value) &&
                                    CurrentServer.ServerType.Id == ServiceTypes.ServerType.GetServerType(6).Id)
                                {
                                    if (CurrentServer.IsLite.GetValueOrDefault())
                                    {
                                        if (chkSearchSubset.IsChecked.GetValueOrDefault())
                                        {
                                            searchString = "(" + queryList
                                                               .Aggregate((i, j) => i + " OR " + j) + ") AND (" +
                                                           DMFUtilities.DMFSettings.Current
                                                               .CustomTitleManagedProperty.Value + ":\"" + Query.Text +
                                                           "\")";
                                        }
                                        else
                                        {
                                            searchString = "(" + queryList
                                                               .Aggregate((i, j) => i + " OR " + j) + ") AND (" +
                                                           DMFUtilities.DMFSettings.Current
                                                               .CustomTitleManagedProperty.Value + ":\"" + Query.Text +
                                                           "*" + "\")";
                                        }
                                    }
                                    else
                                    {
                                        searchString = chkSearchSubset.IsChecked.GetValueOrDefault()
                                            ? "(" + queryList.Aggregate((i, j) => i + " OR " + j) +
                                              ") AND (Title:\"" +
                                              Query.Text + "\")"
                                            : "(" + queryList.Aggregate((i, j) => i + " OR " + j) +
                                              ") AND (Title:\"" +
                                              Query.Text + "*" + "\")";
                                    }
                                }
                                else
                                {
                                    searchString = chkSearchSubset.IsChecked.GetValueOrDefault()
                                        ? "(" + queryList.Aggregate((i, j) => i + " OR " + j) + ") AND (Title:\"" +
                                          Query.Text +
                                          "\")"
                                        : "(" + queryList.Aggregate((i, j) => i + " OR " + j) + ") AND (Title:\"" +
                                          Query.Text +
                                          "*" + "\")";
                                }
                            }
                        }
                    }
                    else
                    {
                        // With no type selected, which CanExecute prevents while types exist, the
                        // query is the title terms alone. Here blank text with any-word checked
                        // produces an empty query string.
                        if (chkSearchAnyWord.IsChecked.GetValueOrDefault())
                        {
                            // Separate with OR
                            List<string> areaQuery = new List<string>();
                            foreach (string query in Query.Text.Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                            {
                                if (!string.IsNullOrEmpty(
                                    DMFUtilities.DMFSettings.Current.CustomTitleManagedProperty.Value) &&
                                    CurrentServer.ServerType.Id == ServiceTypes.ServerType.GetServerType(6).Id)
                                {
                                    if (CurrentServer.IsLite.GetValueOrDefault())
                                    {
                                        areaQuery.Add(chkSearchSubset.IsChecked.GetValueOrDefault()
                                            ? DMFUtilities.DMFSettings.Current.CustomTitleManagedProperty.Value +
                                              ":\"" + query + "\""
                                            : DMFUtilities.DMFSettings.Current.CustomTitleManagedProperty.Value + ":\"" +
                                              query + "*" + "\"");
                                        continue;
                                    }
                                }

                                areaQuery.Add(chkSearchSubset.IsChecked.GetValueOrDefault()
                                    ? "Title:\"" + query + "\""
                                    : "Title:\"" + query + "*" + "\"");
                            }

                            searchString = string.Join(" OR ", areaQuery);
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(
                                DMFUtilities.DMFSettings.Current.CustomTitleManagedProperty.Value) &&
                                CurrentServer.ServerType.Id == ServiceTypes.ServerType.GetServerType(6).Id)
                            {
                                if (CurrentServer.IsLite.GetValueOrDefault())
                                {
                                    searchString = chkSearchSubset.IsChecked.GetValueOrDefault()
                                        ? "(" + DMFUtilities.DMFSettings.Current.CustomTitleManagedProperty.Value +
                                          ":\"" + Query.Text +
                                          "\")"
                                        : "(" + DMFUtilities.DMFSettings.Current.CustomTitleManagedProperty.Value +
                                          ":\"" +
                                          Query.Text + "*" + "\")";
                                }
                                else
                                {
                                    searchString = chkSearchSubset.IsChecked.GetValueOrDefault()
                                        ? "(Title:\"" +
                                          Query.Text + "\")"
                                        : "(Title:\"" + Query.Text + "*" + "\")";
                                }
                            }
                            else
                            {
                                searchString = chkSearchSubset.IsChecked.GetValueOrDefault()
                                    ? "(Title:\"" +
                                      Query.Text + "\")"
                                    : "(Title:\"" + Query.Text + "*" + "\")";
                            }
                        }
                    }

                   

                    // Stored so next and previous resend this exact query with a new start row.
                    this.CurrentQueryText = searchString;
                    _searchWorker.RunWorkerAsync(new SearchEventArgs(_server, searchString, false, CurrentStartRow));
                }
                else
                {
                    // At 14 and below the raw text is sent with the library flag; at version 14
                    // the paging commands reuse this stored text.
                    this.CurrentQueryText = this.Query.Text;
                    _searchWorker.RunWorkerAsync(new SearchEventArgs(_server, Query.Text, includeDocLibs));
                }

                
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Search site tree failed. {ex}");
            }
            finally

            {
               _searchInProgress = true;
            }
            
        }

        /// <summary>
        /// Asks the registry for the three checkbox values plus one value per current search type,
        /// keyed by the type's Text; failures are traced and leave the controls as they are.
        /// </summary>
        private void LoadSearchPreferencesFromRegistry()
        {
            try
            {
                var settingKeys = new List<string> { SearchAnyWordKey, SearchSubSetKey, IncludeDocLibsKey };
                if (this.SearchTypes != null && this.SearchTypes.Any())
                {
                    settingKeys.AddRange(this.SearchTypes.Select(t => t.Text));
                }

                var searchPreferences =
                    DMFUtilities.DMFRegistryInterface.GetRegistryKeys(SearchSiteTreeLastSearchRegistryKey, settingKeys);

                ApplySearchPreferences(searchPreferences);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning($"Failed to retrieve search preferences from registry: {ex}");
            }
        }
        
        /// <summary>
        /// Applies only values that are present and parse as booleans; a missing or malformed value
        /// leaves that control or type unchanged, and an empty dictionary applies nothing.
        /// </summary>
        private void ApplySearchPreferences(IReadOnlyDictionary<string, string> searchPreferences)
        {
            if (searchPreferences == null || searchPreferences.Keys.Any() == false)
            {
                return;
            }

            if (TryGetBooleanValueFromDictionary(searchPreferences, SearchAnyWordKey, out bool searchAnyWordChecked))
            {
                chkSearchAnyWord.IsChecked = searchAnyWordChecked;
            }

            if (TryGetBooleanValueFromDictionary(searchPreferences, SearchSubSetKey, out bool searchSubSetChecked))
            {
                chkSearchSubset.IsChecked = searchSubSetChecked;
            }

            if (TryGetBooleanValueFromDictionary(searchPreferences, IncludeDocLibsKey, out bool includeDocLibsChecked))
            {
                chkIncludeDocLibs.IsChecked = includeDocLibsChecked;
            }

            if (this.SearchTypes == null || this.SearchTypes.Any() == false)
            {
                return;
            }

            foreach (var searchTypeItem in this.SearchTypes)
            {
                if (TryGetBooleanValueFromDictionary(searchPreferences, searchTypeItem.Text,
                    out bool searchTypeItemSelected))
                {
                    searchTypeItem.Selected = searchTypeItemSelected;
                }
            }
        }

        /// <summary>
        /// bool.TryParse accepts "True" or "False" in any case, which matches what bool.ToString
        /// writes on save; isSelected is false whenever the key is missing or the value cannot be
        /// parsed.
        /// </summary>
        private static bool TryGetBooleanValueFromDictionary(IReadOnlyDictionary<string, string> searchPreferences, string key, out bool isSelected)
        {
            isSelected = false;
            return searchPreferences.TryGetValue(key, out var anyWordSearchOption) &&
                   bool.TryParse(anyWordSearchOption, out isSelected);
        }

        /// <summary>
        /// Writes True or False for each checkbox, with an unset checkbox saved as False, and for
        /// each search type's Selected under its Text. Two types with the same Text, or a Text
        /// equal to a checkbox key, make Dictionary.Add throw; nothing is then saved and the
        /// failure is only traced.
        /// </summary>
        private void SaveSearchPreferencesToRegistry()
        {
            try
            {
                var settings = new Dictionary<string, string>
                {
                    {SearchAnyWordKey, chkSearchAnyWord.IsChecked.GetValueOrDefault().ToString()},
                    {SearchSubSetKey, chkSearchSubset.IsChecked.GetValueOrDefault().ToString()},
                    {IncludeDocLibsKey, chkIncludeDocLibs.IsChecked.GetValueOrDefault().ToString()}
                };

                if (this.SearchTypes != null)
                {
                    foreach (var searchTypeItem in this.SearchTypes)
                    {
                        settings.Add(searchTypeItem.Text, searchTypeItem.Selected.ToString());
                    }
                }

                DMFUtilities.DMFRegistryInterface.SetRegistryKeys(SearchSiteTreeLastSearchRegistryKey, settings);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning($"Failed to save search preferences to registry: {ex}");
            }
        }

        /// <summary>
        /// Stores each named column's rendered width, truncated to a whole number in invariant
        /// form, so 120.7 becomes "120". Duplicate header texts make Add throw, and the exception
        /// reaches the Closing handler.
        /// </summary>
        private void SaveColumnWidthsToRegistry()
        {
            var settings = new Dictionary<string, string>();
            foreach (GridViewColumn column in gvSearchResults.Columns)
            {
                string columnName = column?.Header.ToString();

                if (!string.IsNullOrEmpty(columnName))
                {
                    var columnWidth = (int)column.ActualWidth;
                    settings.Add(columnName, columnWidth.ToString(CultureInfo.InvariantCulture));
                }
            }

            DMFUtilities.DMFRegistryInterface.SetRegistryKeys(SearchSiteTreeRegistryKey, settings);

        }
        #endregion
        
        /// <summary>
        /// Clears URL and hides without setting DialogResult or SelectItemOnNavigation.
        /// </summary>
        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            URL = string.Empty;
            Hide();
        }
    }
}
