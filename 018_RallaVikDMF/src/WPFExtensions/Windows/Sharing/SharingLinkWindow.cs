/*
 * Shows the sharing links of one item and lets the user copy, remove or create links, with every
 * service call made through LocalServiceClient on a thread-pool task. On load, the tenant's
 * sharing capabilities pick the default audience radio button, and then the existing links are
 * fetched; an empty result switches straight to the create form. Two views, the links list and the
 * create form, are swapped by ShowLinksView and ShowCreateView, and the Close button doubles as
 * Cancel while the form is open. The form's choices live in public properties that the window
 * exposes as its own DataContext, and CreateSharingOptions turns them into a SharingOptions
 * request. A three-second timer hides the "copied" notice, and the Unloaded handler detaches the
 * timer and picker handlers.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.Utilities;
using RallaVik.DMF.WPFExtensions.Controls.LookAhead.PersonOrGroup;
using SharingCapabilities = RallaVik.DMF.ServiceTypes.SharingCapabilities;

namespace RallaVik.DMF.WPFExtensions.Windows.Sharing
{
    public partial class SharingLinkWindow
    {
        /// <summary>
        /// Supplies the tenant display name, the default link kind and permission, the picker
        /// settings and one SharingAbilities set per audience; these decide which controls are
        /// enabled.
        /// </summary>
        private readonly SharingCapabilities _sharingCapabilities;
        /// <summary>
        /// Computed once from the file name; Block download can only be enabled when this is true.
        /// </summary>
        private readonly bool _isOfficeDocument;
        /// <summary>
        /// These three identifiers are passed unchanged to every proxy call (get, create and
        /// delete), so together they name the shared item.
        /// </summary>
        private readonly string _itemUrl;
        private readonly string _itemId;
        private readonly string _listId;
        /// <summary>
        /// Each copy restarts this timer, so the notice stays until three seconds after the latest
        /// copy.
        /// </summary>
        private readonly System.Windows.Threading.DispatcherTimer _copiedIndicatorTimer =
            new System.Windows.Threading.DispatcherTimer { Interval = TimeSpan.FromSeconds(3) };

        /// <summary>
        /// Null means no choice has been made yet; the first UpdateUiAccordingToSharingAbilities
        /// fills it from the tenant default, and CreateSharingOptions treats null as false.
        /// </summary>
        public bool? AllowEditing { get; set; }
        public bool BlockDownload { get; set; }
        public bool SetExpirationDate { get; set; }
        /// <summary>
        /// Holds the quoted list built by SelectedItems_Changed, or an empty string after the
        /// selection is cleared; it is null until the picker first reports a change.
        /// </summary>
        public string PeoplePickerInput { get; set; }
        /// <summary>
        /// Together with OrganizationOnly this encodes the chosen audience; both false means
        /// specific people.
        /// </summary>
        public bool AllowAnonymousAccess { get; set; } = true;
        public bool OrganizationOnly { get; set; }
        /// <summary>
        /// Defaults to tomorrow, the same earliest day the date picker allows.
        /// </summary>
        public DateTime ExpirationDate { get; set; } = DateTime.Today.AddDays(1);

        public SharingLinkWindow(SharingCapabilities sharingCapabilities,
            string objectName, string webUrl, string itemUrl, string itemId, string listId, string fileName = "")
        {
            // Must run first, because SetLocalizableStrings and the lines below touch named
            // controls created here.
            InitializeComponent();
            // sharingCapabilities is dereferenced here, so a null argument throws before any field
            // is set.
            SetLocalizableStrings(objectName, sharingCapabilities.TenantDisplayName);
            DataContext = this;
            DatePicker.DisplayDateStart = DateTime.Today.AddDays(1);

            _sharingCapabilities = sharingCapabilities;
            _isOfficeDocument = IsOfficeDocument(fileName);
            _itemUrl = itemUrl;
            _itemId = itemId;
            _listId = listId;

            // The view model is set at once, but the selection-change subscription waits for the
            // picker's Loaded event.
            DmfPeoplePicker.ViewModel = new WebViewModel(webUrl, true, true);
            DmfPeoplePicker.Loaded += PeoplePicker_Loaded;
            _copiedIndicatorTimer.Tick += CopiedIndicatorTimer_Tick;
            Unloaded += OnUnloaded;
        }

        /// <summary>
        /// A missing resource key makes the indexer return null and ToString throw, so every key
        /// used here must exist in the application resources.
        /// </summary>
        private void SetLocalizableStrings(string objectName, string tenantDisplayName)
        {
            Title = Application.Current.Resources["_DMF__Share"].ToString() + " " + objectName;
            TextBlockSharingLinks.Text = Application.Current.Resources["_DMF_SharingLinks"].ToString();
            TextBlockLinksMessage.Text = Application.Current.Resources["_DMF_LoadingSharingLinks"].ToString();
            TextBlockAddLink.Text = Application.Current.Resources["_DMF_CreateSharingLink"].ToString();
            TextBlockCopied.Text = Application.Current.Resources["_DMF_LinkCopied"].ToString();
            CloseButton.Content = Application.Current.Resources["_DMF_P163_Close"].ToString();
            TextBlockLink.Text = Application.Current.Resources["_DMF_WhoShouldLinkWorkFor"].ToString();
            RadioButtonAnyOneWithTheLink.Content = Application.Current.Resources["_DMF_AnyoneWithTheLink"].ToString();
            RadioButtonSpecificPeople.Content = Application.Current.Resources["_DMF_SpecificPeople"].ToString();
            // The resource is a format string whose placeholder receives the tenant display name.
            RadioButtonAnyOneInOrganization.Content = string.Format(Application.Current.Resources["_DMF_PeopleIn"].ToString(), tenantDisplayName);
            CbAllowEditing.Content = Application.Current.Resources["_DMF_AllowEditing"].ToString();
            CbExpirationDate.Content = Application.Current.Resources["_DMF_SetExpirationDate"].ToString();
            CbBlockDownload.Content = Application.Current.Resources["_DMF_BlockDownload"].ToString();
            TextBlockLinkSettings.Text = Application.Current.Resources["_DMF_LinkSettings"].ToString();
            CreateLinkButton.Content = Application.Current.Resources["_DMF_CreateSharingLink"].ToString();
        }

        /// <summary>
        /// Returns false for a null or empty name; otherwise it checks the extension against the
        /// list below.
        /// </summary>
        private static bool IsOfficeDocument(string fileName)
        {
            if (string.IsNullOrEmpty(fileName))
            {
                return false;
            }

            string[] officeExtensions =
            {
                ".xlsx", ".xlsm", ".xltx", ".xltm", ".xlsb", ".xls", ".xlt", ".xlam", ".xla",
                ".csv", ".dif", ".slk",
                ".docx", ".docm", ".dotx", ".dotm", ".doc", ".dot",
                ".pptx", ".pptm", ".potx", ".potm", ".ppsx", ".ppsm", ".ppt", ".pot", ".pps", ".thmx"
            };

            // Path.GetExtension keeps the dot, and the method group makes the test "does the
            // file's extension contain a listed extension". For example, "plan.xlsx" gives
            // ".xlsx", which matches, and "notes.txt" gives ".txt", which matches none.
            return officeExtensions.Any(Path.GetExtension(fileName).Contains);
        }

        /// <summary>
        /// An exception leaving an async void handler would be rethrown on the dispatcher, so all
        /// failures are caught and traced here.
        /// </summary>
        private async void SharingLinkWindow_OnLoaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Runs before the links load, so the create form is configured if ShowCreateView
                // reveals it below.
                SetSharingCapabilitiesOnWindow();
                var links = await LoadSharingLinksAsync();
                // A failed load returns null, and null == 0 is false, so the window stays on the
                // links view with the failure text; only a successful empty list opens the create
                // form.
                if (links?.Count == 0)
                {
                    ShowCreateView();
                }
            }
            catch (Exception exception)
            {
                DMFUtilities.Trace.WriteError(exception);
            }
        }

        /// <summary>
        /// Shows a loading message, fetches the links off the UI thread, rebinds the list and
        /// returns the links, or null on failure. It is reused after every create and delete.
        /// </summary>
        private async Task<List<SharingLink>> LoadSharingLinksAsync()
        {
            TextBlockLinksMessage.Text = Application.Current.Resources["_DMF_LoadingSharingLinks"].ToString();
            TextBlockLinksMessage.Visibility = Visibility.Visible;

            List<SharingLink> links = null;
            try
            {
                // The proxy call blocks, so it runs on the thread pool; the captured links
                // variable is read only after the await.
                await Task.Run(() =>
                {
                    LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                    {
                        links = proxy.GetSharingLinks(_itemUrl, _itemId, _listId);
                    });
                });
            }
            catch (Exception exception)
            {
                DMFUtilities.Trace.WriteError(
                    $"Failed to load sharing links for '{_itemUrl}': {exception}");
            }

            // The list is always rebound, to an empty list on failure, so rows from an earlier
            // load never remain.
            LinksList.ItemsSource = (links ?? new List<SharingLink>())
                .Select(link => new SharingLinkRow(link, _sharingCapabilities.TenantDisplayName)).ToList();

            // There are three outcomes: null shows the load-failed text, empty shows the no-links
            // text, and otherwise the message is hidden.
            if (links == null)
            {
                TextBlockLinksMessage.Text = Application.Current.Resources["_DMF_SharingLinksLoadFailed"].ToString();
            }
            else if (links.Count == 0)
            {
                TextBlockLinksMessage.Text = Application.Current.Resources["_DMF_NoSharingLinks"].ToString();
            }
            else
            {
                TextBlockLinksMessage.Visibility = Visibility.Collapsed;
            }

            return links;
        }

        private void AddLink_Click(object sender, RoutedEventArgs e)
        {
            ShowCreateView();
        }

        private void ShowCreateView()
        {
            // Clears any error from an earlier create attempt before the form is shown again.
            TextBlockCreateError.Visibility = Visibility.Collapsed;
            LinksView.Visibility = Visibility.Collapsed;
            AddLinkButton.Visibility = Visibility.Collapsed;
            CreateView.Visibility = Visibility.Visible;
            CreateLinkButton.Visibility = Visibility.Visible;
            // While the form is open, the same button reads Cancel, and CancelOrClose treats it as
            // going back.
            CloseButton.Content = Application.Current.Resources["_DMF_P81_Cancel"].ToString();
        }

        private void ShowLinksView()
        {
            CreateView.Visibility = Visibility.Collapsed;
            CreateLinkButton.Visibility = Visibility.Collapsed;
            // Clears a stale removal error whenever the list view returns.
            TextBlockLinksError.Visibility = Visibility.Collapsed;
            LinksView.Visibility = Visibility.Visible;
            AddLinkButton.Visibility = Visibility.Visible;
            CloseButton.Content = Application.Current.Resources["_DMF_P163_Close"].ToString();
        }

        private void Close_Click(object sender, RoutedEventArgs e)
        {
            CancelOrClose();
        }

        private void SharingLinkWindow_OnKeyDown(object sender, KeyEventArgs e)
        {
            // CloseButton is disabled while a link is being created, so Escape cannot close the
            // window during that call.
            if (e.Key == Key.Escape && CloseButton.IsEnabled)
            {
                e.Handled = true;
                CancelOrClose();
            }
        }

        private void CancelOrClose()
        {
            // Cancel goes back only when there are links to go back to; with an empty list, the
            // form is the only useful view and the window closes.
            if (CreateView.IsVisible && LinksList.HasItems)
            {
                // Canceling an "add link" action - go back to the links view instead of closing the window.
                ShowLinksView();
                return;
            }

            Close();
        }

        private void CopyLink_Click(object sender, RoutedEventArgs e)
        {
            // The copy button lives inside the links item template, so the row input is its link context
            var row = (sender as FrameworkElement)?.DataContext as SharingLinkRow;
            if (row != null)
            {
                CopyToClipboard(row.Url);
            }
        }

        private async void RemoveLink_Click(object sender, RoutedEventArgs e)
        {
            // As in CopyLink_Click, the row comes from the clicked element's DataContext; anything
            // else is ignored.
            var row = (sender as FrameworkElement)?.DataContext as SharingLinkRow;
            if (row == null)
            {
                return;
            }

            var caption = Application.Current.Resources["_DMF_RemoveSharingLink"].ToString();
            var question = Application.Current.Resources["_DMF_RemoveSharingLinkConfirm"].ToString();
            // The modal box is owned by this window; any answer except Yes leaves the link
            // untouched.
            var result = MessageBox.Show(this, question, caption, MessageBoxButton.YesNo, MessageBoxImage.Exclamation);

            if (result != MessageBoxResult.Yes)
            {
                return;
            }

            try
            {
                // Disabling the list and the add button keeps other actions from starting until
                // the finally block turns them back on.
                LinksView.IsEnabled = false;
                AddLinkButton.IsEnabled = false;
                TextBlockLinksError.Visibility = Visibility.Collapsed;

                // A false result from the service shows the removal error and skips the reload, so
                // the row stays visible.
                var success = await Task.Run(() => DeleteSharingLink(row.Link));
                if (!success)
                {
                    ShowLinksError();
                    return;
                }

                // Reloads after a successful delete so the removed row disappears and the
                // empty-list message appears if needed.
                await LoadSharingLinksAsync();
            }
            catch (Exception exception)
            {
                DMFUtilities.Trace.WriteError(
                    $"Failed to remove sharing link for '{_itemUrl}': {exception}");
                ShowLinksError();
            }
            finally
            {
                LinksView.IsEnabled = true;
                AddLinkButton.IsEnabled = true;
            }
        }

        /// <summary>
        /// Runs synchronously on the caller's thread and passes the link's kind and share id to
        /// identify which link to delete; it returns false unless the proxy reports success.
        /// </summary>
        private bool DeleteSharingLink(SharingLink link)
        {
            var removed = false;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
            {
                removed = proxy.DeleteSharingLink(_itemUrl, _itemId, _listId, link.LinkKind, link.ShareId);
            });

            return removed;
        }

        private void ShowLinksError()
        {
            TextBlockLinksError.Text = Application.Current.Resources["_DMF_SharingLinkRemoveFailed"].ToString();
            TextBlockLinksError.Visibility = Visibility.Visible;
        }

        private async void CreateLink_Click(object sender, RoutedEventArgs e)
        {
            // The button's state before the click is saved and restored in finally, rather than
            // forced to true.
            var canCreate = CreateLinkButton.IsEnabled;
            try
            {
                CreateLinkButton.IsEnabled = false;
                // Disabling Close also blocks Escape through SharingLinkWindow_OnKeyDown.
                CloseButton.IsEnabled = false;
                TextBlockCreateError.Visibility = Visibility.Collapsed;

                // The options and the picker input are taken as local snapshots on the UI thread
                // before the background call uses them.
                var sharingOptions = CreateSharingOptions();
                var peoplePickerInput = PeoplePickerInput;
                var sharingLink = string.Empty;
                await Task.Run(() =>
                {
                    LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                    {
                        sharingLink = proxy.CreateSharingLink(_itemUrl, _itemId, _listId, sharingOptions,
                            peoplePickerInput);
                    });
                });

                // A null or empty URL counts as failure; the form stays open with the error shown.
                if (string.IsNullOrEmpty(sharingLink))
                {
                    TextBlockCreateError.Text = Application.Current.Resources["_DMF_SharingLinkCreateFailed"].ToString();
                    TextBlockCreateError.Visibility = Visibility.Visible;
                    return;
                }

                // Switches views first, then copies the new URL with its notice, then reloads so
                // the new link appears in the list.
                ShowLinksView();
                CopyToClipboard(sharingLink);
                await LoadSharingLinksAsync();
            }
            catch (Exception exception)
            {
                DMFUtilities.Trace.WriteError(
                    $"Failed to create sharing link for '{_itemUrl}': {exception}");
                TextBlockCreateError.Text = Application.Current.Resources["_DMF_SharingLinkCreateFailed"].ToString();
                TextBlockCreateError.Visibility = Visibility.Visible;
            }
            finally
            {
                CreateLinkButton.IsEnabled = canCreate;
                CloseButton.IsEnabled = true;
            }
        }

        /// <summary>
        /// Maps the form properties to a request. For example, with both AllowAnonymousAccess and
        /// OrganizationOnly false (specific people), RestrictShareMembership becomes true;
        /// ExpirationDate is sent only when its checkbox is set.
        /// </summary>
        private SharingOptions CreateSharingOptions()
        {
            var sharingOptions = new SharingOptions
            {
                AllowEditing = AllowEditing ?? false,
                BlockDownload = BlockDownload,
                ExpirationDate = SetExpirationDate ? ExpirationDate : (DateTime?)null,
                OrganizationOnly = OrganizationOnly,
                AllowAnonymousAccess = AllowAnonymousAccess,
                RestrictShareMembership = !OrganizationOnly && !AllowAnonymousAccess
            };

            return sharingOptions;
        }

        /// <summary>
        /// Clipboard.SetData throws when the clipboard cannot be opened; in that case only a
        /// warning is traced and the notice is not shown.
        /// </summary>
        private void CopyToClipboard(string url)
        {
            try
            {
                Clipboard.SetData(DataFormats.UnicodeText, url);
            }
            catch (Exception exception)
            {
                DMFUtilities.Trace.WriteWarning($"Could not copy sharing link to the clipboard: {exception.Message}");
                return;
            }

            TextBlockCopied.Visibility = Visibility.Visible;
            // Stop followed by Start restarts the three-second interval even if the notice is
            // already showing.
            _copiedIndicatorTimer.Stop();
            _copiedIndicatorTimer.Start();
        }

        private void CopiedIndicatorTimer_Tick(object sender, EventArgs e)
        {
            // Stopping on the first tick makes the timer one-shot.
            _copiedIndicatorTimer.Stop();
            TextBlockCopied.Visibility = Visibility.Collapsed;
        }

        private void CbAllowEditing_OnChecked(object sender, RoutedEventArgs e)
        {
            // Block download can only happen when read only access is given, so
            // disable it during edit access.
            BlockDownload = false;
            // The property and the checkbox are both cleared, so a request never carries a stale
            // block-download value.
            CbBlockDownload.IsChecked = false;
            CbBlockDownload.IsEnabled = false;
        }

        private void CbAllowEditing_OnUnchecked(object sender, RoutedEventArgs e)
        {
            // Unchecking edit enables Block download again, but only for Office documents.
            CbBlockDownload.IsEnabled = _isOfficeDocument;
        }


        private void PeoplePicker_Loaded(object sender, RoutedEventArgs e)
        {
            // If the view model is not a WebViewModel, the handler stays attached and does
            // nothing.
            if (!(DmfPeoplePicker.ViewModel is WebViewModel viewModel))
            {
                return;
            }

            // Detaching itself keeps a later Loaded event from subscribing SelectedItems_Changed
            // twice.
            DmfPeoplePicker.Loaded -= PeoplePicker_Loaded;
            viewModel.SelectedItemsChanged += SelectedItems_Changed;
            // Whether raw email addresses may be entered follows the tenant's picker settings.
            viewModel.AllowEmailAddresses = _sharingCapabilities.PickerSettings.AllowEmailAddresses;
        }

        private void OnUnloaded(object sender, RoutedEventArgs e)
        {
            _copiedIndicatorTimer.Stop();
            _copiedIndicatorTimer.Tick -= CopiedIndicatorTimer_Tick;
            // Only detaches the selection handler when the view model is a PersonViewModelBase.
            if (DmfPeoplePicker?.ViewModel is PersonViewModelBase viewModel)
            {
                viewModel.SelectedItemsChanged -= SelectedItems_Changed;
            }
        }

        private void SelectedItems_Changed(object sender, EventArgs e)
        {
            // A sender without selected users is treated like an empty selection, which clears
            // PeoplePickerInput.
            var selectedItems = (sender as PersonViewModelBase)?.SelectedUsers ??
                                new List<SharePoint.Types.miveRenPersonOrGroup>();
            if (!selectedItems.Any())
            {
                PeoplePickerInput = string.Empty;
                return;
            }

            // Builds a quoted, escaped JSON-style array of unresolved keys. For example, selecting
            // a@x and b@x gives
            // "[{\"Key\":\"a@x\",\"IsResolved\":false},{\"Key\":\"b@x\",\"IsResolved\":false}]",
            // with the outer quotes included.
            var sb = new System.Text.StringBuilder("\"[");
            foreach (var person in selectedItems)
            {
                // The prefix is two characters long, so a longer buffer means an entry was already
                // written and needs a comma.
                if (sb.Length > 2)
                {
                    sb.Append(",");
                }

                // Each person's Email is inserted as written, with no further escaping.
                sb.Append($"{{\\\"Key\\\":\\\"{person.Email}\\\",\\\"IsResolved\\\":false}}");
            }

            sb.Append("]\"");
            PeoplePickerInput = sb.ToString();
        }

        private void RadioButtonAnyOneWithTheLink_OnChecked(object sender, RoutedEventArgs e)
        {
            // The controls are reconfigured for the anonymous audience before the audience flags
            // are set.
            SetAnonymousSharingCapabilities();

            AllowAnonymousAccess = true;
            OrganizationOnly = false;
        }

        private void RadioButtonSpecificPeople_OnChecked(object sender, RoutedEventArgs e)
        {
            SetSpecificPeopleSharingCapabilities();

            AllowAnonymousAccess = false;
            OrganizationOnly = false;
        }

        private void RadioButtonAnyOneInOrganization_OnChecked(object sender, RoutedEventArgs e)
        {
            SetOrganizationSharingCapabilities();

            AllowAnonymousAccess = false;
            OrganizationOnly = true;
        }

        private void SetAnonymousSharingCapabilities()
        {
            UpdateUiAccordingToSharingAbilities(_sharingCapabilities.AnonymousLinkAbilities);
            // Create is enabled exactly when the selected audience's radio button is enabled, so a
            // disabled default audience also disables Create.
            CreateLinkButton.IsEnabled = RadioButtonAnyOneWithTheLink.IsEnabled;
            DmfPeoplePicker.Visibility = Visibility.Collapsed;
        }

        private void SetSpecificPeopleSharingCapabilities()
        {
            UpdateUiAccordingToSharingAbilities(_sharingCapabilities.PeopleSharingLinkAbilities);
            CreateLinkButton.IsEnabled = RadioButtonSpecificPeople.IsEnabled;
            DmfPeoplePicker.Visibility = Visibility.Visible;
        }

        private void SetOrganizationSharingCapabilities()
        {
            UpdateUiAccordingToSharingAbilities(_sharingCapabilities.OrganizationLinkAbilities);
            CreateLinkButton.IsEnabled = RadioButtonAnyOneInOrganization.IsEnabled;
            DmfPeoplePicker.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Edit is enabled only when the audience can get an edit link, and it is unchecked when
        /// disabled. AllowEditing is filled once, from the tenant default permission (Edit, Review
        /// or FormEdit give CanGetEditLink, anything else false), and is left alone afterwards.
        /// Block download needs a read link, an Office document and view-only access, and
        /// BlockDownload is re-derived so a disabled box cannot leave it true. Expiration needs a
        /// read link with expiration enabled.
        /// </summary>
        private void UpdateUiAccordingToSharingAbilities(SharingAbilities sharingAbilities)
        {
            CbAllowEditing.IsEnabled = sharingAbilities.CanGetEditLink;
            CbAllowEditing.IsChecked = CbAllowEditing.IsEnabled ? CbAllowEditing.IsChecked : false;
            if (AllowEditing == null)
            {
                if (_sharingCapabilities.DefaultShareLinkPermission == SharingPermissionType.Edit ||
                    _sharingCapabilities.DefaultShareLinkPermission == SharingPermissionType.Review ||
                    _sharingCapabilities.DefaultShareLinkPermission == SharingPermissionType.FormEdit)
                {
                    AllowEditing = sharingAbilities.CanGetEditLink;
                }
                else
                {
                    AllowEditing = false;
                }
            }

            CbBlockDownload.IsEnabled = sharingAbilities.CanGetReadLink && _isOfficeDocument && AllowEditing != null &&
                                        !AllowEditing.Value;
            BlockDownload = CbBlockDownload.IsEnabled && CbBlockDownload.IsChecked != null && CbBlockDownload.IsChecked.Value;
            CbExpirationDate.IsEnabled = sharingAbilities.CanGetReadLink && sharingAbilities.IsLinkExpirationEnabled;
            CbExpirationDate.IsChecked = CbExpirationDate.IsEnabled ? CbExpirationDate.IsChecked : false;
        }

        /// <summary>
        /// The default link kind picks the preferred audience, which is checked when its read link
        /// is allowed. For example, in the Direct case with specific people disabled, that button
        /// is unchecked and the other two buttons are each assigned IsChecked true in turn.
        /// </summary>
        private void SetSharingCapabilitiesOnWindow()
        {
            switch (_sharingCapabilities.DefaultLinkKind)
            {
                case SharingLinkType.Direct:
                    RadioButtonSpecificPeople.IsEnabled = _sharingCapabilities.PeopleSharingLinkAbilities.CanGetReadLink;
                    RadioButtonSpecificPeople.IsChecked = RadioButtonSpecificPeople.IsEnabled;
                    RadioButtonAnyOneWithTheLink.IsEnabled = _sharingCapabilities.AnonymousLinkAbilities.CanGetReadLink;
                    RadioButtonAnyOneWithTheLink.IsChecked = !RadioButtonSpecificPeople.IsChecked;
                    RadioButtonAnyOneInOrganization.IsEnabled = _sharingCapabilities.OrganizationLinkAbilities.CanGetReadLink;
                    RadioButtonAnyOneInOrganization.IsChecked = !RadioButtonSpecificPeople.IsEnabled;
                    break;

                case SharingLinkType.Anonymous:
                case SharingLinkType.BlockDownload:
                    RadioButtonAnyOneWithTheLink.IsEnabled = _sharingCapabilities.AnonymousLinkAbilities.CanGetReadLink;
                    RadioButtonAnyOneWithTheLink.IsChecked = RadioButtonAnyOneWithTheLink.IsEnabled;
                    RadioButtonSpecificPeople.IsEnabled = _sharingCapabilities.PeopleSharingLinkAbilities.CanGetReadLink;
                    RadioButtonSpecificPeople.IsChecked = !RadioButtonAnyOneWithTheLink.IsChecked;
                    RadioButtonAnyOneInOrganization.IsEnabled = _sharingCapabilities.OrganizationLinkAbilities.CanGetReadLink;
                    RadioButtonAnyOneInOrganization.IsChecked = !RadioButtonAnyOneWithTheLink.IsEnabled;
                    break;

                default:
                    RadioButtonAnyOneInOrganization.IsEnabled = _sharingCapabilities.OrganizationLinkAbilities.CanGetReadLink;
                    RadioButtonAnyOneInOrganization.IsChecked = RadioButtonAnyOneInOrganization.IsEnabled;
                    RadioButtonAnyOneWithTheLink.IsEnabled = _sharingCapabilities.AnonymousLinkAbilities.CanGetReadLink;
                    RadioButtonAnyOneWithTheLink.IsChecked = !RadioButtonAnyOneInOrganization.IsChecked;
                    RadioButtonSpecificPeople.IsEnabled = _sharingCapabilities.PeopleSharingLinkAbilities.CanGetReadLink;
                    RadioButtonSpecificPeople.IsChecked = !RadioButtonAnyOneInOrganization.IsChecked;
                    break;
            }

            // Comparing with true covers a null IsChecked, which keeps the picker hidden.
            DmfPeoplePicker.Visibility = RadioButtonSpecificPeople.IsChecked == true ? Visibility.Visible : Visibility.Collapsed;
        }
    }
}
