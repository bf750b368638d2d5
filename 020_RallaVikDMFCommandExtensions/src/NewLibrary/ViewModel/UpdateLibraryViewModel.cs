/*
 * Drives a dialog that applies a chosen library type definition to an existing library. Selecting
 * a library option looks up its definition in LibraryDefinitions by name, offers only the
 * definition's views whose display names already exist in ExistingLibraryViews, and records the
 * definition; a failed lookup sets InvalidXml and shows a message. CanOK combines the selected
 * index, the definition, XML validity and progress state, so setters that change these raise its
 * notification. The OK command runs the update on a background task with progress reporting, then
 * closes the window with a true result or resets the progress display and reports the error.
 * LibraryDefinitions and ExistingLibraryViews must be set before an option is selected.
 */
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.CommandExtensions.NewLibrary.Configurations;
using RallaVik.DMF.CommandExtensions.NewLibrary.CreateLibrary;
using RallaVik.DMF.Interop;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Input;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.ViewModel
{
    public class UpdateLibraryViewModel : ViewModelBase
    {
        public string WebUrl { get; set; }
        public string LibraryName { get; set; }
        /// <summary>
        /// Assigned by TrySetLibraryViews only after every check passes; CanOK stays false while it
        /// is null.
        /// </summary>
        public Library SelectedLibraryDefinition { get; set; }
        /// <summary>
        /// Searched by name, ignoring case, whenever an option is selected.
        /// </summary>
        public List<Library> LibraryDefinitions { get; set; }
        /// <summary>
        /// Compared with List.Contains, so a view name must match exactly, including case, to be
        /// offered.
        /// </summary>
        public List<string> ExistingLibraryViews { get; set; }

        private string _libraryTypeLabel = "Library Type";
        public string LibraryTypeLabel
        {
            get { return _libraryTypeLabel; }
            set 
            { 
                _libraryTypeLabel = value; 
                OnPropertyChanged(nameof(LibraryTypeLabel));
            }
        }

        private string _libraryUrl;
        public string LibraryUrl
        {
            get { return _libraryUrl; }
            set 
            { 
                _libraryUrl = value; 
                OnPropertyChanged(nameof(LibraryUrl));
            }
        }

        private ObservableCollection<LibraryViewOption> _libraryViewOptions;
        public ObservableCollection<LibraryViewOption> LibraryViewOptions
        {
            get { return _libraryViewOptions; }
            set
            {
                _libraryViewOptions = value;
                OnPropertyChanged(nameof(LibraryViewOptions));
            }
        }


        private ObservableCollection<LibraryOption> _libraryOptions ;
        public ObservableCollection<LibraryOption> LibraryOptions
        {
            get { return _libraryOptions; }
            set 
            { 
                _libraryOptions = value;
                OnPropertyChanged(nameof(LibraryOptions));
                OnPropertyChanged(nameof(CanOK));
            }
        }

        private LibraryOption _selectedLibraryOption;
        public LibraryOption SelectedLibraryOption
        {
            get { return _selectedLibraryOption; }
            set
            {
                // value must not be null, because its Name is read straight away.
                _selectedLibraryOption = value;

                // Success refreshes the view options and SelectedLibraryDefinition; failure sets
                // InvalidXml, which makes CanOK false.
                if (TrySetLibraryViews(value.Name))
                {
                    InvalidXml = false;
                }
                else
                {
                    InvalidXml = true;
                    // The resource text is a format string with "XML" as argument 0 and the
                    // option's label as argument 1.
                    System.Windows.Forms.MessageBox.Show(string.Format(System.Windows.Application.Current.Resources["_DMF_InvalidXmlForLibrary"].ToString(), "XML", value.Label), ViewTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }

                // Raised after the lookup, so bindings read the refreshed views and validity;
                // ShowViews depends on LibraryViewOptions.
                OnPropertyChanged(nameof(SelectedLibraryOption));
                OnPropertyChanged(nameof(ShowViews));
                OnPropertyChanged(nameof(CanOK));
            }
        }

        private bool _invalidXml;
        /// <summary>
        /// Its setter raises only CanOK's notification, not one for InvalidXml itself.
        /// </summary>
        public bool InvalidXml
        {
            get { return _invalidXml; }
            set
            {
                _invalidXml = value;
                OnPropertyChanged(nameof(CanOK));
            }
        }

        /// <summary>
        /// A value of -1 makes CanOK false.
        /// </summary>
        private int _selectedLibraryOptionIndex;
        public int SelectedLibraryOptionIndex
        {
            get { return _selectedLibraryOptionIndex; }
            set
            {
                _selectedLibraryOptionIndex = value;

                OnPropertyChanged(nameof(SelectedLibraryOptionIndex));
                OnPropertyChanged(nameof(CanOK));
            }
        }

        private string _tooltipTitle;
        public string TooltipTitle
        {
            get { return _tooltipTitle; }
            set
            {
                _tooltipTitle = value;
                OnPropertyChanged(nameof(TooltipTitle));
            }
        }

        private string _optionDescription;
        public string OptionDescription
        {
            get { return _optionDescription; }
            set
            {
                _optionDescription = value;
                OnPropertyChanged(nameof(OptionDescription));
            }
        }
        
        private bool _inProgress;
        /// <summary>
        /// CanOK, CanCancel and CanEnterData all read InProgress, so each of their notifications is
        /// raised here.
        /// </summary>
        public bool InProgress
        {
            get { return _inProgress; }
            set
            {
                _inProgress = value;
                OnPropertyChanged(nameof(InProgress));
                OnPropertyChanged(nameof(CanOK));
                OnPropertyChanged(nameof(CanCancel));
                OnPropertyChanged(nameof(CanEnterData));
            }
        }

        public bool CanEnterData
        {
            get { return !InProgress; }
        }

        public bool CanOK
        {
            // Example: index 0, a definition set, valid XML and no update running gives true;
            // index -1 or a running update gives false.
            get { return SelectedLibraryOptionIndex != -1 && SelectedLibraryDefinition != null && !InvalidXml && !InProgress; }
        }

        public bool CanCancel
        {
            get { return !InProgress; }
        }
        
        /// <summary>
        /// Starts true, but the constructor sets it to false.
        /// </summary>
        private bool _loading = true;
        public bool Loading
        {
            get { return _loading; }
            set
            {
                _loading = value;
                OnPropertyChanged(nameof(Loading));
            }
        }

        public bool ShowViews
        {
            get
            {
                // False when no existing view matched a view in the definition, and also right
                // after construction.
                return LibraryViewOptions.Any();
            }
        }

        public UpdateLibraryViewModel()
        {
            // The collections are created before anything reads them, so ShowViews and
            // TrySetLibraryViews can use them without null checks.
            LibraryViewOptions = new ObservableCollection<LibraryViewOption>();
            LibraryOptions = new ObservableCollection<LibraryOption>();

            InProgress = false;
            Progress = 0;
            Total = 100;

            Loading = false;
        }

        private RelayCommand _cancelCommand;
        public ICommand CancelCommand
        {
            get
            {
                // Created on first use and then cached; the command parameter should be an element
                // inside the dialog so that Window.GetWindow finds its window.
                return _cancelCommand ?? (_cancelCommand = new RelayCommand(x =>
                {
                    Cancel(Window.GetWindow(x as DependencyObject));
                }));
            }
        }

        /// <summary>
        /// WPF throws InvalidOperationException when DialogResult is set on a window not shown with
        /// ShowDialog; any exception here is logged, not rethrown.
        /// </summary>
        public void Cancel(Window window)
        {
            try
            {
                window.DialogResult = false;
                window.Close();
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
            }
        }

        private RelayCommand _okCommand;
        public ICommand OKCommand
        {
            get
            {
                return _okCommand ?? (_okCommand = new RelayCommand(x =>
                {
                    // The returned task is not awaited, so the command returns at once;
                    // UpdateLibrary catches and reports its own exceptions.
                    UpdateLibrary(Window.GetWindow(x as DependencyObject)).GetAwaiter();
                }));
            }
        }

        public async Task UpdateLibrary(Window window)
        {
            // Progress<T> captures the synchronization context of the thread that creates it, here
            // the UI thread when called from OKCommand, so reports from the background task raise
            // ProgressChanged on that thread.
            Progress<(string status, int progress)> progress = new Progress<(string status, int progress)>();
            progress.ProgressChanged += Progress_ProgressChanged;
            
            try
            {
                Progress = 0;
                // Setting InProgress disables OK, Cancel and data entry until the update ends.
                InProgress = true;
                
                UpdateLibrary updateLibrary = new UpdateLibrary(WebUrl, LibraryName);
                // Runs on a thread-pool thread; ToList hands it a separate list holding the same
                // view option objects.
                var updateResult = await Task.Run(() => updateLibrary.Execute(SelectedLibraryOption.Name, SelectedLibraryDefinition, LibraryViewOptions.ToList(), progress));
                var completed = updateResult.OperationSuccessful;
                var message = updateResult.CurrentAction;
                
                if (completed)
                {
                    InProgress = false;
                    // A true DialogResult tells the code that called ShowDialog that the update
                    // succeeded.
                    window.DialogResult = true;
                    window.Close();
                }
                else
                {
                    // Resets the progress display and enables the dialog again so the user can
                    // retry or cancel; CurrentAction becomes the second line of the message.
                    Progress = 0;
                    InProgress = false;
                    Status = string.Empty;
                    System.Windows.Forms.MessageBox.Show(string.Format("{0}.\n{1}", System.Windows.Application.Current.Resources["_DMF_Failed"], message), ViewTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
            }
            catch (Exception ex)
            {
                // Unexpected exceptions get the same reset but only a generic message; the details
                // go to the log.
                Progress = 0;
                InProgress = false;
                Status = string.Empty;
                Logging.LogError(ex);
                System.Windows.Forms.MessageBox.Show(System.Windows.Application.Current.Resources["_DMF__GenericError"].ToString(), ViewTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // Runs in finally, so the handler is detached on success, on failure and after an
                // exception.
                progress.ProgressChanged -= Progress_ProgressChanged;
            }
        }
        
        /// <summary>
        /// Returns false, with a log entry, when the name is blank, no definition matches it, the
        /// definition has no list instance, or the list instance has no views.
        /// </summary>
        private bool TrySetLibraryViews(string libraryTypeName)
        {
            if (string.IsNullOrWhiteSpace(libraryTypeName))
            {
                Logging.LogError("The libraryTypeName is null, empty or whitespace.");
                return false;
            }
            else
            {
                // Cleared before the lookup, so every failure except a blank name leaves the view
                // list empty; a blank name leaves the previous views in place.
                LibraryViewOptions.Clear();

                // Example: "contracts" matches a definition named "Contracts" because case is
                // ignored.
                var definition = LibraryDefinitions.FirstOrDefault(ld => libraryTypeName.Equals(ld.Name, StringComparison.OrdinalIgnoreCase));

                if (definition == null)
                {
                    Logging.LogError($"NewLibraries.xml does not contain a library with the name '{libraryTypeName}'.");
                    return false;
                }

                var listInstance = definition.GetListInstance();

                if (listInstance == null)
                {
                    Logging.LogError($"List instance XML not supplied for library with the name '{definition.Name}'.");
                    return false;
                }

                if (!listInstance.Views.Any())
                {
                    Logging.LogError($"List instance XML contains no views for library with the name '{definition.Name}'.");
                    return false;
                }

                // Only views the library already has are offered, each with Overwrite set to
                // false; views the library lacks are not listed.
                foreach (var view in listInstance.Views)
                {
                    if (ExistingLibraryViews.Contains(view.DisplayName))
                    {
                        LibraryViewOptions.Add(new LibraryViewOption()
                        {
                            ViewName = view.DisplayName,
                            Overwrite = false
                        });
                    }
                }

                // Set only after all checks pass, which lets CanOK become true.
                this.SelectedLibraryDefinition = definition;

                return true;
            }
        }
    }
}
