/*
 * Backs the approve/reject dialog: it loads a file's current moderation status and comment from
 * SharePoint, lets the user choose Approved, Rejected or Pending and edit the comment, then writes
 * both back. InitializeAsync must run first, because it stores the site URL and file paths that
 * the save path reuses. The OK command saves through SetModerationStatusAsync, clears the shared
 * command cache for the file, and closes the window passed as the command parameter. InProgress is
 * true until loading finishes and while a save runs.
 */
using RallaVik.DMF.CommandExtensions.ContentApproval.Internal;
using RallaVik.DMF.CommandExtensions.ContentApproval.Utilities;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Utilities;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.CommandExtensions.ContentApproval.ViewModel
{
    public class ApproveRejectViewModel : ViewModelBase
    {
        private string _comment;
        /// <summary>
        /// Starts true so the dialog shows as loading until InitializeAsync's finally block clears
        /// it.
        /// </summary>
        private bool _inProgress = true;
        private int _selectedDocumentApprovalIndex;
        private RelayCommand _okCommand;
        private string _webUrl;
        private string _serverRelativeFileUrl;
        private string _fullFilePath;


        public string Comment
        {
            get => _comment;
            set
            {
                _comment = value;
                OnPropertyChanged("Comment");
            }
        }

        public bool InProgress
        {
            get => _inProgress;
            set
            {
                _inProgress = value;
                OnPropertyChanged("InProgress");
                // NotLoading is derived from InProgress, so it is announced here too.
                OnPropertyChanged("NotLoading");
            }
        }

        /// <summary>
        /// A new list is built on each read, in the fixed order Approved=0, Rejected=1, Pending=2.
        /// SelectedDocumentApprovalIndex is a position in this order.
        /// </summary>
        public List<DocumentStatus> DocumentApprovalStatus => new List<DocumentStatus>()
            {
                new DocumentStatus(ModerationStatus.Approved, Application.Current.Resources["_DMF_Approved"].ToString()),
                new DocumentStatus(ModerationStatus.Rejected, Application.Current.Resources["_DMF_Rejected"].ToString()),
                new DocumentStatus(ModerationStatus.Pending, Application.Current.Resources["_DMF_Pending"].ToString())
            };

        public int SelectedDocumentApprovalIndex
        {
            get => _selectedDocumentApprovalIndex;
            set
            {
                _selectedDocumentApprovalIndex = value;
                OnPropertyChanged("SelectedDocumentApprovalIndex");
            }
        }

        public ICommand OkCommand
        {
            get
            {
                // Created once on first read. The task is not awaited, so ApproveOrRejectFileAsync
                // handles its own errors, and the command parameter becomes the source used to
                // find the window.
                return _okCommand ?? (_okCommand = new RelayCommand(x => {
                    ApproveOrRejectFileAsync(x);
                }));
            }
        }

        public bool NotLoading
        {
            get { return !InProgress; }
        }

        public async Task InitializeAsync(string webUrl, string fullFilePath)
        {
            try
            {
                _webUrl = webUrl;
                _fullFilePath = fullFilePath;
                _serverRelativeFileUrl = DMFUrlUtility.GetServerRelativeUrl(fullFilePath);

                using (ClientContext context = await AuthenticationManager.GetAuthenticatedContextAsync(webUrl))
                {
                    ListItem listItem = await LoadListItemAsync(webUrl, context);

                    // The stored status is converted to an int and then cast to the SharePoint
                    // enum.
                    ModerationStatus moderationStatus = (ModerationStatus)Convert.ToInt32(listItem["_ModerationStatus"]);

                    //Set Selected Document's Approval Status
                    SelectedDocumentApprovalIndex = DocumentApprovalStatus.FindIndex(x => x.ModerationStatus == moderationStatus);

                    //Set Document's Comment
                    Comment = Convert.ToString(listItem["_ModerationComments"]);
                }
            }
            catch (Exception ex)
            {
                // Load errors are only logged, so the dialog still opens with default values.
                Logging.LogError(string.Format("Exception occurred while trying to initialise {0} for file '{1}': {2}", nameof(ApproveRejectViewModel), fullFilePath, ex));
            }
            finally
            {
                InProgress = false;
            }
        }

        private async Task<ListItem> LoadListItemAsync(string webUrl, ClientContext context)
        {
            // Depends on _serverRelativeFileUrl, which InitializeAsync sets.
            var file = CommandUtility.GetFile(webUrl, context, _serverRelativeFileUrl);
            var listItem = file.ListItemAllFields;
            // Only the two moderation fields are requested, which keeps the query small.
            context.Load(listItem, i => i["_ModerationStatus"], i => i["_ModerationComments"]);
            await context.ExecuteQueryAsync();
            return listItem;
        }

        private async Task ApproveOrRejectFileAsync(object source)
        {
            try
            {
                InProgress = true;

                //Set Moderation Status
                await SetModerationStatusAsync();

                // Runs only after a successful save, because SetModerationStatusAsync rethrows on
                // failure.
                CommandUtility.InvalidateCache(_fullFilePath);

                //Close Window
                if (source is DependencyObject)
                {
                    // The window closes only when the parameter is a UI element that sits inside a
                    // window. Otherwise the dialog stays open.
                    Window.GetWindow((DependencyObject)source)?.Close();
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(string.Format("Exception occurred while trying to approve/reject file: {0}", ex));
            }
            finally
            {
                InProgress = false;
            }
        }

        /// <summary>
        /// Set Moderation Status for selected document
        /// </summary>
        private async Task SetModerationStatusAsync()
        {
            try
            {
                using (ClientContext context = await AuthenticationManager.GetAuthenticatedContextAsync(_webUrl))
                {
                    // The item is loaded again in a new context rather than reusing the one from
                    // InitializeAsync.
                    var listItem = await LoadListItemAsync(_webUrl, context);
                    if (SelectedDocumentApprovalIndex >= 0)
                    {
                        listItem["_ModerationStatus"] = (int)DocumentApprovalStatus[SelectedDocumentApprovalIndex].ModerationStatus;
                    }
                    // The comment is written on every save, even when the index is -1 and the
                    // status is left as it was.
                    listItem["_ModerationComments"] = Comment;
                    listItem.Update();
                    await context.ExecuteQueryAsync();
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and passed on, so the caller does not clear the cache or
                // close the window when the save failed.
                Logging.LogError(string.Format("Exception occurred while trying to set moderation status for file '{0}': {1}", _serverRelativeFileUrl, ex));
                throw;
            }
        }
    }
}
