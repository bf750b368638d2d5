/*
 * Backs the new-subscription dialog. LoadAsync fetches the content types for a server, the
 * selected content type decides which fields are edited, and SaveCommand writes the supported
 * fields as a new item in the Subscriptions list. IsLoading, LoadFailed and ValidationErrors
 * together decide whether Save is enabled. A save runs inside Task.Run and closes the window only
 * if the create step left LoadFailed false.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Threading.Tasks;
using System.Windows.Controls;
using RallaVik.DMF.Interop;
using System.Collections.Generic;
using RallaVik.DMF.WPFExtensions;
using System.Collections.ObjectModel;
using RallaVik.SharePoint.Types;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.PushFavorites.Management.Model;
using Field = RallaVik.DMF.PushFavorites.Management.Model.Field;

namespace RallaVik.DMF.PushFavorites.Management
{
    public partial class ItemPropertiesViewModel : ViewModelBase
    {
        /// <summary>
        /// The Subscriptions list is looked up in the web at List.ParentWebUrl, so it must live in
        /// the same web as the list whose fields are edited.
        /// </summary>
        private const string SubscriptionsListTitle = @"Subscriptions";

        /// <summary>
        /// _contentTypes is the single source for List, SelectedFields and SelectedSupportedFields;
        /// null means nothing has been loaded.
        /// </summary>
        private ContentTypeCollection _contentTypes;
        private ContentType _selectedContentType;
        private RelayCommand _cancelCommand;
        private RelayCommand _saveCommand;
        private bool _isLoading;
        private bool _loadFailed;
        private string _lastErrorMessage;

        public List List => _contentTypes?.List;

        public ObservableCollection<ValidationError> ValidationErrors { get; }

        /// <summary>
        /// Starts in the loading state so that Save stays disabled until the first LoadAsync
        /// finishes.
        /// </summary>
        public ItemPropertiesViewModel()
        {
            _isLoading = true;
            _loadFailed = false;
            _lastErrorMessage = string.Empty;
            ValidationErrors = new ObservableCollection<ValidationError>();
        }

        public async Task LoadAsync(IServer server)
        {
            try
            {
                // Bound properties and ValidationErrors are changed only after switching to the
                // main thread.
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();

                // State is reset before the fetch, so a reload for another server clears the old
                // fields and errors and keeps Save disabled while it runs.
                IsLoading = true;
                LoadFailed = false;
                LastErrorMessage = string.Empty;
                ContentTypes = null;
                ValidationErrors.Clear();

                var contentTypes = await LoadContentTypesAsync(server);
                ContentTypes = contentTypes;

                IsLoading = false;
            }
            catch (Exception ex)
            {
                // Errors are not rethrown. LastErrorMessage carries the text to the view, and
                // LoadFailed keeps Save disabled.
                DMFUtilities.Trace.WriteError(ex);

                IsLoading = false;
                LoadFailed = true;
                LastErrorMessage = ex.Message;
            }
        }

        /// <summary>
        /// Maps a tree item type to a label. Site collections and sites both give "Site", and null
        /// or an unlisted type gives null.
        /// </summary>
        private static string GetFavoriteType(TreeItemTypes? itemType)
        {
            if (!itemType.HasValue)
                return null;

            if (itemType.HasValue)
            {
                switch (itemType.Value)
                {
                    case TreeItemTypes.SiteCollection:
                    case TreeItemTypes.Site:
                        return "Site";

                    case TreeItemTypes.Library:
                        return "Library";

                    case TreeItemTypes.Folder:
                        return "Folder";

                    case TreeItemTypes.DocumentSet:
                        return "Document Set";
                }
            }

            return null;
        }
        
        /// <summary>
        /// With no relative subscriptions path, the server's own Path is returned (or null for a
        /// null server). Otherwise the trimmed relative path is joined to the scheme and host of
        /// Path only, so a Path ending in /sites/a plus "/sites/subs/" gives that host with
        /// /sites/subs.
        /// </summary>
        private static Uri GetSubscriptionsWebUrl(IServer server)
        {
            if (string.IsNullOrWhiteSpace(server?.SubscriptionsServerRelativePath))
                return server?.Path;

            var siteUrl = server.Path.GetComponents(UriComponents.SchemeAndServer, UriFormat.SafeUnescaped).TrimEnd('/');
            var webUrlPath = server.SubscriptionsServerRelativePath.Trim('/');

            return new Uri(siteUrl + @"/" + webUrlPath);
        }

        public bool IsLoading
        {
            get { return _isLoading; }
            set
            {
                _isLoading = value;
                OnPropertyChanged("IsLoading");
                // The requery makes SaveCommand re-run CanExecuteAction, which depends on this
                // flag; LoadFailed's setter does the same.
                CommandManager.InvalidateRequerySuggested();
            }
        }

        public bool LoadFailed
        {
            get { return _loadFailed; }
            set
            {
                _loadFailed = value;
                OnPropertyChanged("LoadFailed");
                CommandManager.InvalidateRequerySuggested();
            }
        }

        public string LastErrorMessage
        {
            get { return _lastErrorMessage; }
            set
            {
                _lastErrorMessage = value;
                OnPropertyChanged("LastErrorMessage");
            }
        }

        public ContentTypeCollection ContentTypes
        {
            get { return _contentTypes; }
            set
            {
                _contentTypes = value;
                OnPropertyChanged("ContentTypes");

                // When the list uses content types, the first one is preselected and that setter
                // raises SelectedFields. Otherwise the event is raised here, so the field list
                // refreshes either way.
                if (_contentTypes != null && _contentTypes.List?.ContentTypesEnabled == true)
                    SelectedContentType = _contentTypes.FirstOrDefault();
                else
                    OnPropertyChanged("SelectedFields");
            }
        }

        public ContentType SelectedContentType
        {
            get { return _selectedContentType; }
            set
            {
                _selectedContentType = value;
                // Clears errors from the previous field set so that they don't keep Save disabled
                // once other fields are bound.
                ValidationErrors.Clear();

                OnPropertyChanged("SelectedContentType");
                OnPropertyChanged("SelectedFields");
            }
        }

        /// <summary>
        /// Fields come from the selected content type when the list uses content types, and from
        /// the list itself otherwise. With nothing loaded or selected, an empty list is returned.
        /// </summary>
        public IEnumerable<Field> SelectedFields
        {
            get
            {
                if (ContentTypes == null)
                    return new List<Field>();

                if (ContentTypes.List.ContentTypesEnabled)
                    return SelectedContentType?.Fields ?? new List<Field>();

                return ContentTypes.List.Fields;
            }
        }

        /// <summary>
        /// Follows the same source rules as SelectedFields but returns the supported subset; these
        /// are the fields written on save.
        /// </summary>
        public IEnumerable<Field> SelectedSupportedFields
        {
            get
            {
                if (ContentTypes == null)
                    return new List<Field>();

                if (ContentTypes.List.ContentTypesEnabled)
                    return SelectedContentType?.SupportedFields ?? new List<Field>();

                return ContentTypes.List.SupportedFields;
            }
        }

        public ICommand SaveCommand
        {
            get
            {
                if (_saveCommand != null)
                    return _saveCommand;

                return _saveCommand = new RelayCommand(SaveCommandAction, CanExecuteAction);
            }
        }

        /// <summary>
        /// Saving needs a finished, successful load (and save) and no outstanding validation errors.
        /// </summary>
        private bool CanExecuteAction(object obj)
        {
            return !IsLoading && !LoadFailed && !ValidationErrors.Any();
        }

        /// <summary>
        /// A parameter that isn't an ItemPropertiesView becomes null, so the save still runs but no
        /// window is closed.
        /// </summary>
        private void SaveCommandAction(object obj)
        {
            // Try calling async method without awaiting it
            _ = Task.Run(async () =>
            {
                await SaveAsync(obj as ItemPropertiesView);
            });
        }

        public ICommand CancelCommand
        {
            get
            {
                // The parameter is cast to Button, so any other parameter throws here. Cancel
                // closes the window through the same CloseWindow path as a successful save.
                return _cancelCommand ?? (_cancelCommand = new RelayCommand(x =>
                {
                    Cancel((Button)x);
                }));
            }
        }

        public bool CanShowField(Field field)
        {
            return Field.CanShowField(field);
        }

        /// <summary>
        /// Errors are traced here and shown through LastErrorMessage and LoadFailed, so callers
        /// never see an exception.
        /// </summary>
        public async Task CreateSubscriptionAsync()
        {
            try
            {
                await Task.Run(async () =>
                {
                    await CreateSubscriptionTaskAsync();
                });
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                LastErrorMessage = ex.Message;
                LoadFailed = true;
            }
        }

        private async Task CreateSubscriptionTaskAsync()
        {
            try
            {
                // Only supported fields are written. An empty set still creates the item, with
                // only its content type set when content types are enabled.
                var fields = SelectedSupportedFields.Any() ? new List<Field>(SelectedSupportedFields) : new List<Field>();
                using (var context = await AuthenticationManager.GetAuthenticatedContextAsync(List!.ParentWebUrl))
                {
                    var subscriptionsList = context.Web.Lists.GetByTitle(SubscriptionsListTitle);
                    var newItem = subscriptionsList.AddItem(new Microsoft.SharePoint.Client.ListItemCreationInformation());
                    // SelectedContentType is expected to be set here whenever content types are
                    // enabled, since the ContentTypes setter preselects the first one.
                    if (List.ContentTypesEnabled)
                        newItem["ContentTypeId"] = SelectedContentType.Id;

                    foreach (var field in fields)
                        SetFieldValue(field, newItem);

                    newItem.Update();

                    // Nothing is sent until this call. Errors are logged and rethrown, so the
                    // dialog stays open and shows them.
                    await context.ExecuteQueryAsync();
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(ex);
                throw;
            }
        }

        /// <summary>
        /// User and taxonomy fields hold lists, but only one entry is written: the first user, or
        /// the first non-null term. For example, two chosen users store only the first user's login
        /// name. Other fields are assigned their Value as it is.
        /// </summary>
        private static void SetFieldValue(Field field, Microsoft.SharePoint.Client.ListItem listItem)
        {
            if (field == null)
                return;

            var value = field.Value;

            if (field.IsUserField())
            {
                if (field.Value is IList<miveRenPersonOrGroup> personOrGroup)
                {
                    var userValue = personOrGroup.FirstOrDefault();
                    if (userValue != null)
                        listItem[field.InternalName] = Microsoft.SharePoint.Client.FieldUserValue.FromUser(userValue.LoginName);
                }

                // Returns even when the value is not such a list or has no usable entry, leaving
                // the column unset rather than assigning the raw value.
                return;
            }

            if (field.IsTaxonomyField())
            {
                if (field.Value is IList<FieldTaxonomyValue> taxonomyValues)
                {
                    var taxonomyValue = taxonomyValues.FirstOrDefault(i => i != null);
                    if (taxonomyValue != null)
                        listItem[field.InternalName] = taxonomyValue.TermValue;
                }

                return;
            }

            listItem[field.InternalName] = value;
        }

        /// <summary>
        /// The window closes after the create attempt only if it succeeded; otherwise it stays
        /// open with the error and the entered values.
        /// </summary>
        private async Task SaveAsync(DependencyObject view)
        {
            // Save is enabled only while LoadFailed is false, so reading it after the create step
            // tells whether this attempt failed.
            await CreateSubscriptionAsync();
            if (!LoadFailed)
                CloseWindow(view);
        }

        private static void Cancel(DependencyObject button)
        {
            CloseWindow(button);
        }

        /// <summary>
        /// Window access is queued through DispatcherUtility.BeginInvoke, because the save path
        /// reaches here from inside Task.Run. A null object, or one outside any window, is ignored,
        /// and DialogResult is set to false for both save and cancel.
        /// </summary>
        private static void CloseWindow(DependencyObject obj)
        {
            DispatcherUtility.BeginInvoke(new Action(() =>
            {
                if (obj == null)
                    return;

                var window = Window.GetWindow(obj);
                if (window == null)
                    return;

                window.DialogResult = false;
                window.Close();
            }));
        }
    }
}
