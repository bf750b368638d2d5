using System;
using System.ComponentModel;
using System.Windows;

namespace RallaVik.Solutions.Provisioning.Internal
{
    /// <summary>
    /// Property change notice, progress (Status, Progress of Total) and the error path of the
    /// dialogs: the error is logged, its message goes to the temporary log and the error dialog.
    /// </summary>
    public abstract class ViewModelBase : INotifyPropertyChanged
    {
        private string _status;
        private int _progress;
        private int _total;

        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        public string Status { get => _status; set { _status = value; OnPropertyChanged(nameof(Status)); } }

        public int Progress { get => _progress; set { _progress = value; OnPropertyChanged(nameof(Progress)); } }

        public int Total { get => _total; set { _total = value; OnPropertyChanged(nameof(Total)); } }

        /// <summary>
        /// Shows the error dialog over the given window (or the process main window when null).
        /// </summary>
        protected void HandleException(Exception ex, Window window)
        {
            Log.FullLog(ex.ToString());
            Log.TempLog(ex.Message);
            Status = ex.Message;

            var errorView = new View.ErrorView();
            errorView.evvm.ErrorTitle = "Error";
            if (window != null)
                errorView.Owner = window;
            else
                WindowUtility.SetProcessMainWindowOwner(errorView);
            errorView.ShowDialog();
        }
    }
}
