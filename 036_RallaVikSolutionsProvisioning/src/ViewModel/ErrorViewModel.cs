/*
 * Backs an error dialog by loading the temporary log into Output when constructed and exposing a
 * bindable title, that output and a details-visibility string. Both commands are created on first
 * access: OK closes the window that holds its parameter, and Show Details toggles the details
 * visibility. Exceptions in either action are written to the full log instead of being rethrown.
 */
using RallaVik.Solutions.Provisioning.Internal;
using System;
using System.Windows;
using System.Windows.Input;

namespace RallaVik.Solutions.Provisioning.ViewModel {

    public class ErrorViewModel : ViewModelBase {
        /// <summary>
        /// Holds a visibility name as text, starting as "Collapsed"; each set raises change
        /// notification so the bound element updates.
        /// </summary>
        public string IsShowDetailsVisible {
            get {
                return _isShowDetailsVisible;
            }

            set {
                _isShowDetailsVisible = value;
                OnPropertyChanged("IsShowDetailsVisible");
            }
        }
        public string Output {
            get {
                return _output;
            }

            set {
                _output = value;
                OnPropertyChanged("Output");
            }
        }
        public string ErrorTitle {
            get {
                return _errorTitle;
            }

            set {
                _errorTitle = value;
                OnPropertyChanged("ErrorTitle");
            }
        }

        private RelayCommand _okCommand = null;
        private RelayCommand _showDetailsCommand = null;
        private string _isShowDetailsVisible = "Collapsed";
        private string _output = string.Empty;
        private string _errorTitle = string.Empty;
        public ErrorViewModel() {
            // Output is read once here, so later log writes do not appear in an open dialog.
            Output = Log.ReadTempLog();
        }
        public ICommand OKCommand {
            get {
                if (_okCommand == null) {
                    _okCommand = new RelayCommand(x =>
                    {
                        // The command parameter must be an element inside the dialog so that
                        // Window.GetWindow can find the hosting window.
                        this.Cancel(Window.GetWindow(x as DependencyObject)); ;
                    });
                }
                return _okCommand;
            }
        }
        public void Cancel(Window window) {
            try {
                // A failed close, including a null window, is logged and not rethrown.
                window.Close();
            }catch(Exception ex) {
                Log.FullLog( string.Format("ErrorViewViewModel.Cancel Exception:{0}", ex));
            }
        }
        public ICommand ShowDetailsCommand {
            get {
                if(_showDetailsCommand == null) {
                    _showDetailsCommand = new RelayCommand(x =>
                    {
                        this.ShowDetails(); ;
                    });
                }
                return _showDetailsCommand;
            }
        }
        public void ShowDetails() {
            try {
                // Any value other than "Visible", including the initial "Collapsed", switches to
                // "Visible", so the first click shows the details.
                if (IsShowDetailsVisible == "Visible") {
                    IsShowDetailsVisible = "Collapsed";
                } else {
                    IsShowDetailsVisible = "Visible";
                }
            }
            catch (Exception ex) {
                Log.FullLog(string.Format("ErrorViewViewModel.ShowDetails Exception:{0}", ex));
            }
        }
        }
}
