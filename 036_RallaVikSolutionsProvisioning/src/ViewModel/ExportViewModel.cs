/*
 * Backs an export dialog. It holds the selected item's scope, path and URLs, plus the site URL and
 * export directory, and each setter raises a change notification so bindings refresh. The OK
 * command builds an SpItem from the selection and exports it with four handlers. While that runs,
 * InProgress is true, which turns off CanOK and CanCancel. Cancel and a successful export both set
 * DialogResult and close the window that hosts the command parameter.
 */
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.PnpCore.Domain.PnP;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.Solutions.Provisioning.Domain;
using RallaVik.Solutions.Provisioning.Internal;
using System;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

namespace RallaVik.Solutions.Provisioning.ViewModel
{
    public class ExportViewModel : ViewModelBase
    {
        private TreeItemTypes _selectedItemBaseItemType;
        private string _selectedItemPath;
        private string _selectedItemParentWebUrl;
        private string _selectedItemWebAppUrl;
        private string _siteUrl;
        private string _exportDirectory;
        private bool _inProgress;
        /// <summary>
        /// Starts true, so EnableGrid is false until something sets Loading to false.
        /// </summary>
        private bool _loading = true;
        private RelayCommand _cancelCommand;
        private RelayCommand _okCommand;

        #region Properties

        public TreeItemTypes SelectedItem_BaseItemType
        {
            get => _selectedItemBaseItemType;
            set
            {
                _selectedItemBaseItemType = value;
                OnPropertyChanged("SelectedItem_BaseItemType");
            }
        }

        public string SelectedItem_Path
        {
            get => _selectedItemPath;
            set
            {
                _selectedItemPath = value;
                OnPropertyChanged("SelectedItem_Path");
            }
        }

        public string SelectedItem_ParentWebUrl
        {
            get => _selectedItemParentWebUrl;
            set
            {
                _selectedItemParentWebUrl = value;
                OnPropertyChanged("SelectedItem_ParentWebUrl");
            }
        }

        public string SelectedItem_WebAppUrl
        {
            get => _selectedItemWebAppUrl;
            set
            {
                _selectedItemWebAppUrl = value;
                OnPropertyChanged("SelectedItem_WebAppUrl");
            }
        }

        public string SiteUrl
        {
            get
            {
                return _siteUrl;
            }
            set
            {
                _siteUrl = value;
                OnPropertyChanged("SiteUrl");
            }
        }

        public string ExportDirectory
        {
            get => _exportDirectory;
            set
            {
                _exportDirectory = value;
                OnPropertyChanged("ExportDirectory");
            }
        }

        public bool InProgress
        {
            get => _inProgress;
            set
            {
                _inProgress = value;
                OnPropertyChanged("InProgress");
                // CanOK and CanCancel are computed from InProgress and have no setters, so their
                // notifications must be raised here or bound buttons would not refresh.
                OnPropertyChanged("CanOK");
                OnPropertyChanged("CanCancel");
            }
        }

        public bool Loading
        {
            get => _loading;
            set
            {
                _loading = value;
                OnPropertyChanged("Loading");
                // EnableGrid is derived from Loading, so it is notified here for the same reason.
                OnPropertyChanged("EnableGrid");
            }
        }

        public bool CanOK => !InProgress;

        public bool CanCancel => !InProgress;

        public bool EnableGrid => !Loading;

        public ExportViewModel()
        {
            InProgress = false;
            // Setting InProgress through the property raises the initial notifications before the
            // temporary log is deleted.
            Log.DeleteTempLog();
        }

        #endregion

        /// <summary>
        /// The command is created on first access and reused; its parameter is an element inside
        /// the dialog, and Window.GetWindow finds its hosting window.
        /// </summary>
        public ICommand CancelCommand => _cancelCommand ?? (_cancelCommand = new RelayCommand(x => Cancel(Window.GetWindow(x as DependencyObject))));
        public void Cancel(Window window)
        {
            try
            {
                // Any exception while setting DialogResult or closing, for example on a window not
                // opened with ShowDialog, is logged instead of thrown.
                window.DialogResult = false;
                window.Close();
            }
            catch (Exception ex)
            {
                Log.FullLog(ex.ToString());
            }
        }

        /// <summary>
        /// GetAwaiter starts the export without waiting for it, so the command returns at once;
        /// errors are handled inside ExportConfiguration.
        /// </summary>
        public ICommand OKCommand => _okCommand ?? (_okCommand = new RelayCommand(x => ExportConfiguration(Window.GetWindow(x as DependencyObject)).GetAwaiter()));

        public async Task ExportConfiguration(Window window)
        {
            try
            {
                InProgress = true;
                Status = "Exporting Configuration";
                // Progress reads 1 of 2 while the export runs and is set to Total once it
                // finishes.
                Progress = 1;
                Total = 2;

                var spItem = new SpItem(DmfToPnpConverter.ToPnpSpScope(SelectedItem_BaseItemType), SelectedItem_Path, SelectedItem_ParentWebUrl, SelectedItem_WebAppUrl);

                // The flags are combined into one value and passed as an int.
                var handlers = Handlers.Features | Handlers.Fields | Handlers.Lists | Handlers.ContentTypes;
                await BusinessProcessor.Execute_Export_Async(spItem, (int)handlers);

                Progress = Total;
                InProgress = false;

                // The folder is opened and the dialog closed only if the window is still shown
                // when the export completes.
                if (window.IsVisible)
                {
                    Process.Start(ExportDirectory);
                    
                    window.DialogResult = true;
                    window.Close();
                }
            }
            catch (Exception ex)
            {
                // InProgress is reset first so OK and Cancel are enabled again before the error is
                // handled.
                InProgress = false;
                HandleException(ex, null);
            }
        }
    }
}
