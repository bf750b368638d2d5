/*
 * Backs the publish dialog: when OK is pressed, it publishes the file at FullFilePath on the site
 * at WebUrl with the entered comment. It then clears the shared command cache for that file and
 * closes the window passed as the command parameter. InProgress disables OK while the request
 * runs.
 */
using RallaVik.DMF.CommandExtensions.ContentApproval.Utilities;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Utilities;
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.CommandExtensions.ContentApproval.ViewModel
{
    public class PublishWindowViewModel : ViewModelBase
    {
        private string _comment;
        private bool _inProgress;
        private RelayCommand _okCommand;

        /// <summary>
        /// WebUrl and FullFilePath must be set by the caller before OK is used; they are not
        /// checked here.
        /// </summary>
        public string WebUrl { get; set; }

        public string FullFilePath { get; set; }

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
                // CanOk is derived from InProgress and is announced with it.
                OnPropertyChanged("CanOk");
            }
        }

        public bool CanOk
        {
            get { return !InProgress; }
        }

        public ICommand OkCommand
        {
            get
            {
                // Created once. The returned task is not awaited, so all errors are handled inside
                // PublishDocumentAsync.
                return _okCommand ?? (_okCommand = new RelayCommand(x => {
                    PublishDocumentAsync(x);
                }));
            }
        }

        public async Task PublishDocumentAsync(object source)
        {
            try
            {
                InProgress = true;

                string serverRelativeFileUrl = DMFUrlUtility.GetServerRelativeUrl(FullFilePath);

                using (ClientContext context = await AuthenticationManager.GetAuthenticatedContextAsync(WebUrl))
                {
                    var file = CommandUtility.GetFile(WebUrl, context, serverRelativeFileUrl);
                    var listItem = file.ListItemAllFields;
                    context.Load(listItem);
                    await context.ExecuteQueryAsync();
                    // Publish runs in a second round trip, after the item has been loaded, and the
                    // comment becomes the publishing comment.
                    listItem.File.Publish(Comment);
                    await context.ExecuteQueryAsync();
                    // The cache is cleared so the next CanPublish or CanUnpublish check reloads
                    // the file's state.
                    CommandUtility.InvalidateCache(FullFilePath);
                }

                //Close Window
                if (source is DependencyObject)
                {
                    // Any failure jumps to the catch before this point, so the window stays open
                    // when publishing fails.
                    Window.GetWindow((DependencyObject)source)?.Close();
                }
            }
            catch (Exception ex)
            {
                Logging.LogError(string.Format("Exception occurred while trying to publish file '{0}': {1}", FullFilePath, ex));
            }
            finally
            {
                InProgress = false;
            }
        }
    }
}
