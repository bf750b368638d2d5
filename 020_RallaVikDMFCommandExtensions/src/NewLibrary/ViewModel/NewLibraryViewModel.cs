/*
 * Backs the dialog for creating a new library. It holds the offered library types and their folder
 * structure options, along with the name, number and optional user fields, and works out which
 * fields are visible, which are editable and whether OK is allowed. In UpdateViewModel, the chosen
 * option's configuration type decides whether name and number are pre-filled and locked, mirrored,
 * or left to the user. A misconfigured option falls back to the default type and blocks OK. Most
 * setters raise change notifications for the properties derived from them, chiefly CanOK. OK
 * validates the trimmed input, then runs CreateNewLibrary on a worker thread, relays its progress
 * and closes the window with a result on success.
 */
using RallaVik.DMF.CommandExtensions.Configurations;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.CommandExtensions.NewLibrary.Configurations;
using RallaVik.DMF.CommandExtensions.NewLibrary.CreateLibrary;
using RallaVik.DMF.CommandExtensions.NewLibrary.Utilities;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Interop;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Input;
using MessageBox = System.Windows.Forms.MessageBox;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.ViewModel
{
    public class NewLibraryViewModel : ViewModelBase
    {
        /// <summary>
        /// Set by the first UpdateViewModel call made with readyForInitialisation; until then,
        /// calls from the selection setter return at once.
        /// </summary>
        private bool _initialised;
        private bool _invalidXml;
        private string _webUrl;
        private LibraryConfigurationType _libraryConfigurationType;
        private ObservableCollection<LibraryOption> _libraryOptions;
        private LibraryOption _selectedLibraryOption;
        private int _selectedLibraryOptionIndex;
        private ObservableCollection<FolderStructureOption> _folderStructureOptions;
        private FolderStructureOption _selectedFolderStructureOption;
        private int _selectedFolderStructureOptionIndex;
        private ExtendedProperty _userExtendedProperty;
        private string _libraryUser;
        private RelayCommand _showPeoplePickerCommand;
        private string _libraryTypeLabel = "Library Type";
        private string _libraryContentLabel = "Library Content";
        private string _libraryName;
        private string _libraryNameLabel = "Library Name";
        private string _libraryNumber;
        private string _libraryNumberLabel = "Library Number";
        private bool _inProgress;
        /// <summary>
        /// Decides whether the number box is shown for the default and name-only configuration
        /// types; it is assigned from outside.
        /// </summary>
        private bool _libraryNumberVisibilityForDefaultLibraryConfigurationType;
        private bool _libraryNumberVisible;
        private string _numberingListWebUrl;
        private string _numberingListTitle;
        private LibraryConfiguration _config;
        private RelayCommand _cancelCommand;
        private RelayCommand _okCommand;

        public NewLibraryViewModel()
        {
            // The collections start empty rather than null because LibraryTypeVisible,
            // LibraryContentVisible and CanOK read their Count directly.
            LibraryOptions = new ObservableCollection<LibraryOption>();
            FolderStructureOptions = new ObservableCollection<FolderStructureOption>();
            InProgress = false;
            Progress = 0;
            Total = 100;
        }

        public SitePropertyValues SitePropertyValues { get; set; }

        /// <summary>
        /// Set to true by UpdateViewModel during initialisation when nothing is left for the user
        /// to enter.
        /// </summary>
        [SuppressMessage("ReSharper", "AutoPropertyCanBeMadeGetOnly.Global")]
        public bool AutoExecute { get; set; }

        /// <summary>
        /// Applies the selected option's configuration type to the name and number fields. The
        /// first call must pass readyForInitialisation. It then uses option 0 and acts only when
        /// exactly one option exists; with several options it waits for the user's choice, which
        /// arrives through the SelectedLibraryOption setter and is looked up by
        /// SelectedLibraryOptionIndex.
        /// </summary>
        public void UpdateViewModel(bool readyForInitialisation = false)
        {
            if (!readyForInitialisation && !_initialised)
            {
                return;
            }

            _initialised = true;

            if (!LibraryOptions.Any())
            {
                return;
            }

            // Cleared before the checks so that an earlier misconfigured option stops blocking OK
            // once a valid one is chosen.
            InvalidXml = false;

            if (readyForInitialisation && LibraryOptions.Count > 1)
            {
                return;
            }

            LibraryOption libraryOption = readyForInitialisation ? LibraryOptions[0] : LibraryOptions[SelectedLibraryOptionIndex];

            switch (libraryOption.LibraryConfigurationType)
            {
                case LibraryConfigurationType.LibraryNameAndNumberSpecified:
                    if (string.IsNullOrWhiteSpace(libraryOption.LibraryName) || string.IsNullOrWhiteSpace(libraryOption.LibraryNumber))
                    {
                        HandleMisconfiguration(libraryOption);
                        return;
                    }

                    SetLibraryNameAndNumberSpecified(libraryOption);

                    if (readyForInitialisation)
                    {
                        // With fewer than two folder structures and no user field, nothing remains
                        // to fill in. For example, a single option with name and number specified
                        // and one folder structure sets AutoExecute and skips the rest.
                        if (FolderStructureOptions?.Count < 2 && UserExtendedProperty == null)
                        {
                            AutoExecute = true;
                            return;
                        }
                    }

                    break;
                case LibraryConfigurationType.LibraryNameSpecified:
                    if (string.IsNullOrWhiteSpace(libraryOption.LibraryName))
                    {
                        HandleMisconfiguration(libraryOption);
                        return;
                    }

                    SetLibraryNameSpecified(libraryOption);

                    // no library number textbox
                    if (readyForInitialisation && !LibraryNumberVisible)
                    {
                        // Same rule as for a specified name and number, but applied only when the
                        // number box is hidden, since a visible box still needs a typed number.
                        if (FolderStructureOptions?.Count < 2 && UserExtendedProperty == null)
                        {
                            AutoExecute = true;
                            return;
                        }
                    }

                    break;
                case LibraryConfigurationType.LibraryNumberSpecified:
                    if (string.IsNullOrWhiteSpace(libraryOption.LibraryNumber))
                    {
                        HandleMisconfiguration(libraryOption);
                        return;
                    }

                    // The number is fixed and locked while the name stays editable; auto-execution
                    // is never considered for this type.
                    SetLibraryNumberSpecified(libraryOption);
                    break;
                case LibraryConfigurationType.UseLibraryNameForLibraryNumber:
                    // Both fields start empty, and the number then follows whatever name is typed,
                    // through the LibraryName setter.
                    SetUseLibraryNameForLibraryNumber();
                    break;
                default:
                    SetDefaultLibraryConfigurationType();
                    break;
            }
        }

        /// <summary>
        /// Clears both fields and leaves them editable; the number box appears only if
        /// LibraryNumberVisibilityForDefaultLibraryConfigurationType is true.
        /// </summary>
        private void SetDefaultLibraryConfigurationType()
        {
            LibraryName = string.Empty;
            LibraryNumber = string.Empty;
            LibraryNumberVisible = LibraryNumberVisibilityForDefaultLibraryConfigurationType;
            LibraryConfigurationType = LibraryConfigurationType.Default;
        }

        private void SetLibraryNameAndNumberSpecified(LibraryOption libraryOption)
        {
            LibraryName = libraryOption.LibraryName;
            LibraryNumber = libraryOption.LibraryNumber;
            LibraryNumberVisible = true;
            LibraryConfigurationType = LibraryConfigurationType.LibraryNameAndNumberSpecified;
        }

        private void SetLibraryNameSpecified(LibraryOption libraryOption)
        {
            LibraryName = libraryOption.LibraryName;
            LibraryNumber = string.Empty;
            LibraryNumberVisible = LibraryNumberVisibilityForDefaultLibraryConfigurationType;
            LibraryConfigurationType = LibraryConfigurationType.LibraryNameSpecified;
        }

        private void SetLibraryNumberSpecified(LibraryOption libraryOption)
        {
            LibraryName = string.Empty;
            LibraryNumber = libraryOption.LibraryNumber;
            LibraryNumberVisible = true;
            LibraryConfigurationType = LibraryConfigurationType.LibraryNumberSpecified;
        }

        private void SetUseLibraryNameForLibraryNumber()
        {
            LibraryName = string.Empty;
            LibraryNumber = string.Empty;
            LibraryNumberVisible = true;
            // The type is set last, after both fields are emptied; from here on every LibraryName
            // change is copied into the number.
            LibraryConfigurationType = LibraryConfigurationType.UseLibraryNameForLibraryNumber;
        }

        /// <summary>
        /// Sets InvalidXml, which keeps CanOK false until a later UpdateViewModel clears it. It
        /// then warns the user, naming the option's label, and falls back to the default type so
        /// that both fields become editable.
        /// </summary>
        private void HandleMisconfiguration(LibraryOption libraryOption)
        {
            InvalidXml = true;
            Logging.LogError($"The library type named '{libraryOption.Name}' is not configured correctly for '{libraryOption.LibraryConfigurationType}', therefore setting the configuration type to default.");
            MessageBox.Show(
                string.Format(System.Windows.Application.Current.Resources["_DMF_InvalidXmlForLibrary"].ToString(), "XML", libraryOption.Label),
                ViewTitle,
                MessageBoxButtons.OK,
                MessageBoxIcon.Exclamation);
            SetDefaultLibraryConfigurationType();
        }

        /// <summary>
        /// The setter raises only CanOK; the SelectedLibraryOption setter raises InvalidXml itself
        /// after UpdateViewModel may have changed it.
        /// </summary>
        public bool InvalidXml
        {
            get => _invalidXml;
            set
            {
                _invalidXml = value;
                OnPropertyChanged(nameof(CanOK));
            }
        }

        public TreeItemTypes BaseItemType { get; set; }

        public string WebUrl
        {
            get => _webUrl;
            set
            {
                _webUrl = value;
                OnPropertyChanged(nameof(WebUrl));
            }
        }

        public string WebAppUrl { get; set; }

        public LibraryConfigurationType LibraryConfigurationType
        {
            get => _libraryConfigurationType;
            set
            {
                _libraryConfigurationType = value;
                OnPropertyChanged(nameof(LibraryConfigurationType));
                OnPropertyChanged(nameof(LibraryNameEnabled));
                OnPropertyChanged(nameof(LibraryNumberEnabled));
            }
        }

        public string LibraryTypeLabel
        {
            get => _libraryTypeLabel;
            set
            {
                _libraryTypeLabel = value;
                OnPropertyChanged(nameof(LibraryTypeLabel));
            }
        }

        /// <summary>
        /// The type chooser appears only with more than one option, which matches UpdateViewModel
        /// waiting for a choice in that case.
        /// </summary>
        public bool LibraryTypeVisible => LibraryOptions.Count > 1;

        public ObservableCollection<LibraryOption> LibraryOptions
        {
            get => _libraryOptions;
            set
            {
                _libraryOptions = value;
                OnPropertyChanged(nameof(LibraryOptions));
                OnPropertyChanged(nameof(LibraryTypeVisible));
                OnPropertyChanged(nameof(CanOK));
            }
        }

        /// <summary>
        /// A new selection rebuilds the folder structure list and the user field from the option
        /// before UpdateViewModel reapplies its configuration type. A null selection skips all of
        /// this and only notifies, which leaves CanOK false.
        /// </summary>
        public LibraryOption SelectedLibraryOption
        {
            get => _selectedLibraryOption;
            set
            {
                _selectedLibraryOption = value;

                if (_selectedLibraryOption != null)
                {
                    UpdateFolderStructureOptions(_selectedLibraryOption);

                    UserExtendedProperty = _selectedLibraryOption.UserExtendedProperty;
                    UpdateViewModel();
                }

                OnPropertyChanged(nameof(SelectedLibraryOption));
                OnPropertyChanged(nameof(InvalidXml));
                OnPropertyChanged(nameof(CanOK));
            }
        }

        public int SelectedLibraryOptionIndex
        {
            get => _selectedLibraryOptionIndex;
            set
            {
                _selectedLibraryOptionIndex = value;
                OnPropertyChanged(nameof(SelectedLibraryOptionIndex));
            }
        }

        public string LibraryContentLabel
        {
            get => _libraryContentLabel;
            set
            {
                _libraryContentLabel = value;
                OnPropertyChanged(nameof(LibraryContentLabel));
                OnPropertyChanged(nameof(CanOK));
            }
        }

        /// <summary>
        /// The folder structure chooser appears only with two or more entries; a single entry is
        /// preselected instead.
        /// </summary>
        public bool LibraryContentVisible => FolderStructureOptions.Count > 1;

        private void UpdateFolderStructureOptions(LibraryOption libraryOption)
        {
            // The option's folder structures are copied into a new collection. The only entry is
            // preselected by index when there is exactly one, while -1 leaves the choice to the
            // user.
            FolderStructureOptions = new ObservableCollection<FolderStructureOption>(libraryOption.folderStructureOptions);
            SelectedFolderStructureOptionIndex = libraryOption.folderStructureOptions.Count == 1 ? 0 : -1;
        }

        public ObservableCollection<FolderStructureOption> FolderStructureOptions
        {
            get => _folderStructureOptions;
            set
            {
                _folderStructureOptions = value;
                OnPropertyChanged(nameof(FolderStructureOptions));
                OnPropertyChanged(nameof(LibraryContentVisible));
                OnPropertyChanged(nameof(CanOK));
            }
        }

        public FolderStructureOption SelectedFolderStructureOption
        {
            get => _selectedFolderStructureOption;
            set
            {
                _selectedFolderStructureOption = value;
                OnPropertyChanged(nameof(SelectedFolderStructureOption));
                OnPropertyChanged(nameof(CanOK));
            }
        }

        public int SelectedFolderStructureOptionIndex
        {
            get => _selectedFolderStructureOptionIndex;
            set
            {
                _selectedFolderStructureOptionIndex = value;
                OnPropertyChanged(nameof(SelectedFolderStructureOptionIndex));
            }
        }

        public ExtendedProperty UserExtendedProperty
        {
            get => _userExtendedProperty;
            set
            {
                _userExtendedProperty = value;

                // Pre-fills the user from the site property named by SourceColumn when the site
                // has that value; otherwise the current LibraryUser is kept. SitePropertyValues
                // must be assigned before a non-null property arrives, because it is read here
                // without a null check.
                if (_userExtendedProperty != null && SitePropertyValues.ContainsKey(UserExtendedProperty.SourceColumn))
                {
                    LibraryUser = SitePropertyValues[UserExtendedProperty.SourceColumn];
                }

                OnPropertyChanged(nameof(LibraryUser));
                OnPropertyChanged(nameof(LibraryUserLabel));
                OnPropertyChanged(nameof(LibraryUserVisibility));
                OnPropertyChanged(nameof(LibraryUserRequired));
            }
        }

        public bool LibraryUserVisibility => UserExtendedProperty != null;

        public string LibraryUserLabel => UserExtendedProperty?.Label;

        /// <summary>
        /// A user counts as required only when a property exists and its Required flag is true; a
        /// null property means not required.
        /// </summary>
        public bool LibraryUserRequired => UserExtendedProperty is { Required: true };

        public string LibraryUser
        {
            get => _libraryUser;
            set
            {
                _libraryUser = value;
                OnPropertyChanged(nameof(LibraryUser));
                OnPropertyChanged(nameof(CanOK));
            }
        }

        /// <summary>
        /// Created on first access and cached, like the other commands.
        /// </summary>
        public ICommand ShowPeoplePickerCommand => _showPeoplePickerCommand ?? (_showPeoplePickerCommand = new RelayCommand(x =>
                                                       {
                                                           ShowDMFPeoplePicker();
                                                       }));

        public void ShowDMFPeoplePicker()
        {
            // Replaces LibraryUser with the picker's result, which also re-evaluates CanOK.
            LibraryUser = PeoplePickerHelper.GetUserEmailAddress(WebUrl, WebAppUrl);
        }

        public string LibraryNameLabel
        {
            get => _libraryNameLabel;
            set
            {
                _libraryNameLabel = value;
                OnPropertyChanged(nameof(LibraryNameLabel));
                OnPropertyChanged(nameof(CanOK));
            }
        }

        public string LibraryName
        {
            get => _libraryName;
            set
            {
                _libraryName = value;
                // In UseLibraryNameForLibraryNumber mode the number's backing field is written
                // directly, so typing "Finance" sets both name and number to "Finance".
                // LibraryNumber is notified in every mode.
                if (LibraryConfigurationType == LibraryConfigurationType.UseLibraryNameForLibraryNumber)
                {
                    _libraryNumber = _libraryName;
                }

                OnPropertyChanged(nameof(LibraryName));
                OnPropertyChanged(nameof(LibraryNumber));
                OnPropertyChanged(nameof(CanOK));
            }
        }

        /// <summary>
        /// The name is locked when it comes from configuration, and both fields are locked while a
        /// creation runs.
        /// </summary>
        public bool LibraryNameEnabled =>
            CanEnterData &&
            LibraryConfigurationType != LibraryConfigurationType.LibraryNameAndNumberSpecified &&
            LibraryConfigurationType != LibraryConfigurationType.LibraryNameSpecified;

        public string LibraryNumberLabel
        {
            get => _libraryNumberLabel;
            set
            {
                _libraryNumberLabel = value;
                OnPropertyChanged(nameof(LibraryNumberLabel));
                OnPropertyChanged(nameof(CanOK));
            }
        }

        public string LibraryNumber
        {
            get => _libraryNumber;
            set
            {
                _libraryNumber = value;
                OnPropertyChanged(nameof(LibraryNumber));
                OnPropertyChanged(nameof(CanOK));
            }
        }

        /// <summary>
        /// The number is locked when it is configured or mirrored from the name, as well as during
        /// a run.
        /// </summary>
        public bool LibraryNumberEnabled =>
            CanEnterData &&
            LibraryConfigurationType != LibraryConfigurationType.LibraryNameAndNumberSpecified &&
            LibraryConfigurationType != LibraryConfigurationType.LibraryNumberSpecified &&
            LibraryConfigurationType != LibraryConfigurationType.UseLibraryNameForLibraryNumber;

        public bool InProgress
        {
            get => _inProgress;
            set
            {
                _inProgress = value;
                OnPropertyChanged(nameof(InProgress));
                OnPropertyChanged(nameof(CanOK));
                OnPropertyChanged(nameof(CanCancel));
                OnPropertyChanged(nameof(CanEnterData));
            }
        }

        public bool LibraryNumberVisibilityForDefaultLibraryConfigurationType
        {
            get => _libraryNumberVisibilityForDefaultLibraryConfigurationType;
            set
            {
                _libraryNumberVisibilityForDefaultLibraryConfigurationType = value;
                OnPropertyChanged(nameof(LibraryNumberVisibilityForDefaultLibraryConfigurationType));
            }
        }

        public bool LibraryNumberVisible
        {
            get => _libraryNumberVisible;
            set
            {
                _libraryNumberVisible = value;
                OnPropertyChanged(nameof(LibraryNumberVisible));
            }
        }

        public string NumberingListWebUrl
        {
            get => _numberingListWebUrl;
            set
            {
                _numberingListWebUrl = value;
                OnPropertyChanged(nameof(NumberingListWebUrl));
            }
        }

        public string NumberingListTitle
        {
            get => _numberingListTitle;
            set
            {
                _numberingListTitle = value;
                OnPropertyChanged(nameof(NumberingListTitle));
            }
        }

        public LibraryConfiguration Config
        {
            get => _config;
            set
            {
                _config = value;
                OnPropertyChanged(nameof(Config));
            }
        }

        public bool CanEnterData => !InProgress;

        /// <summary>
        /// Every condition must hold. A single unselected folder structure, or a visible number box
        /// left blank, keeps OK disabled. Name and number are checked in trimmed form, matching the
        /// trimming in CreateLibrary, and the number only when its box is visible.
        /// </summary>
        public bool CanOK =>
            !InvalidXml &&
            SelectedLibraryOption != null &&
            (FolderStructureOptions.Count == 0 || SelectedFolderStructureOption != null) &&
            (!string.IsNullOrWhiteSpace(LibraryName) && !ValidationHelper.TitleContainsIllegalCharacters(LibraryName.Trim())) &&
            (!LibraryNumberVisible || (!string.IsNullOrWhiteSpace(LibraryNumber) && !ValidationHelper.UrlSegmentContainsIllegalCharacters(LibraryNumber.Trim()))) &&
            (!LibraryUserRequired || !string.IsNullOrWhiteSpace(LibraryUser)) &&
            !InProgress;

        public bool CanCancel => !InProgress;

        #region Commands

        /// <summary>
        /// The command parameter is expected to be an element inside the dialog; Window.GetWindow
        /// finds the window that hosts it.
        /// </summary>
        public ICommand CancelCommand => _cancelCommand ?? (_cancelCommand = new RelayCommand(x => { Cancel(Window.GetWindow(x as DependencyObject)); }));

        public void Cancel(Window window)
        {
            // A DialogResult of false tells the opener the dialog was cancelled; any failure here
            // is logged rather than rethrown.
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

        /// <summary>
        /// CreateLibrary reports its own errors and closes the window itself, so the command only
        /// starts it.
        /// </summary>
        public ICommand OKCommand => _okCommand ?? (_okCommand = new RelayCommand(x => { CreateLibrary(Window.GetWindow(x as DependencyObject)).GetAwaiter(); }));

        public async Task CreateLibrary(Window window)
        {
            // Progress<T> is created on the UI thread, so reports from the worker thread raise
            // ProgressChanged back on that thread; the handler is removed in the finally block.
            var progress = new Progress<(string Status, int ProgressPercentage)>();
            progress.ProgressChanged += Progress_ProgressChanged;

            try
            {
                // Trimming through the setters updates the visible fields and matches the trimmed
                // values that CanOK checked.
                LibraryName = LibraryName?.Trim();
                LibraryNumber = LibraryNumber?.Trim();
                // An option's own validation models take precedence; the configuration's shared
                // list is used only when the option has none.
                List<RallaVik.DMF.CommandExtensions.Configurations.ValidationModel> validationModels = SelectedLibraryOption.ValidationModels.Any() ? SelectedLibraryOption.ValidationModels : Config.ValidationModels;
                // A failed validation returns before any progress state changes, which leaves the
                // dialog open for corrections.
                if (!Config.ValidationDisabled && !IsValid(LibraryName, LibraryNumber, validationModels))
                {
                    return;
                }

                // In test mode the run stops once validation passes and shows a message instead of
                // creating anything.
                if (CreateCommandUtility.TestValidation)
                {
                    MessageBox.Show(
                        $"{System.Windows.Application.Current.Resources["_DMF_ValidationPassed"]}.\n{System.Windows.Application.Current.Resources["_DMF_SetTestValidationSettingToFalse"]}",
                        ViewTitle,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Asterisk);
                    return;
                }

                // Setting InProgress disables OK, Cancel and both input fields until the run ends.
                Progress = 0;
                InProgress = true;

                // The creator receives the option's user property and the chosen user. Execute
                // then runs on a thread-pool thread with the trimmed name and number, the option
                // name, and the folder structure name, which is null when none is selected.
                var createLibrary = new CreateNewLibrary(BaseItemType, 
                    WebUrl,
                    Config,
                    validationModels,
                    NumberingListWebUrl,
                    NumberingListTitle)
                    {
                        UserExtendedProperty = SelectedLibraryOption.UserExtendedProperty,
                        LibraryUser = LibraryUser
                    };

                (bool OperationSuccessful, string CurrentAction) returnObject = await Task.Run(() => createLibrary.Execute(LibraryName, LibraryNumber, SelectedLibraryOption.Name, SelectedFolderStructureOption?.Name, progress));

                if (returnObject.OperationSuccessful)
                {
                    // On success the window closes with DialogResult true, so the opener can tell
                    // that the library was created.
                    InProgress = false;

                    window.DialogResult = true;
                    window.Close();
                }
                else
                {
                    // On failure the progress state is reset so the user can adjust the input and
                    // retry; CurrentAction names the step that failed.
                    Progress = 0;
                    InProgress = false;
                    Status = string.Empty;

                    MessageBox.Show(
                        $"{System.Windows.Application.Current.Resources["_DMF_Failed"]}.\n{returnObject.CurrentAction}",
                        ViewTitle,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Exclamation);
                }
            }
            catch (Exception ex)
            {
                // Unexpected exceptions get the same reset, are logged, and are shown to the user
                // as a generic error.
                Progress = 0;
                InProgress = false;
                Status = string.Empty;

                Logging.LogError(ex);

                MessageBox.Show(
                    System.Windows.Application.Current.Resources["_DMF__GenericError"].ToString(),
                    ViewTitle,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Hand);
            }
            finally
            {
                // Unsubscribing here, on every exit path, keeps the handler from outliving this
                // run.
                progress.ProgressChanged -= Progress_ProgressChanged;
            }
        }

        #endregion
    }
}
