/*
 * Base for WPF view models that expose a window title, a status line and progress counters.
 * IsValid checks a name and number against regex-based validation models, and
 * HasValidPropertyValue shows a failure in a message box captioned with ViewTitle.
 * Progress_ProgressChanged turns a (text, value) progress report into Progress and Status updates.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using RallaVik.DMF.CommandExtensions.Configurations;
using RallaVik.DMF.CommandExtensions.Helpers;
using RallaVik.DMF.Interop;

namespace RallaVik.DMF.CommandExtensions.Internal
{
    public abstract class ViewModelBase : INotifyPropertyChanged
    {
        private string _viewTitle;
        private string _status;
        private int _total;
        private int _progress;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Does nothing when no handler is attached.
        /// </summary>
        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Each of these setters raises PropertyChanged on every assignment, even when the value is
        /// unchanged.
        /// </summary>
        public string ViewTitle
        {
            get => _viewTitle;
            set
            {
                _viewTitle = value;
                OnPropertyChanged("ViewTitle");
            }
        }
        public string Status
        {
            get => _status;
            set
            {
                _status = value;
                OnPropertyChanged("Status");
            }
        }

        public int Total
        {
            get => _total;
            set
            {
                _total = value;
                OnPropertyChanged("Total");
            }
        }

        public int Progress
        {
            get => _progress;
            set
            {
                _progress = value;
                OnPropertyChanged("Progress");
            }
        }

        /// <summary>
        /// Disabled models are skipped, and property names match regardless of case through
        /// ToUpper. The name is always checked, but the number only when non-blank, so an empty
        /// number passes. Unknown property names are logged and ignored. The first failing model
        /// ends the loop with false, so at most one message box appears. A null validationModels
        /// throws from foreach.
        /// </summary>
        protected virtual bool IsValid(string name, string number, List<ValidationModel> validationModels)
        {
            foreach (var validationModel in validationModels)
            {
                if (!validationModel.Disabled)
                {
                    switch (validationModel.PropertyName.ToUpper())
                    {
                        case "NAME":
                            if (!HasValidPropertyValue(name, validationModel)) return false;

                            break;
                        case "NUMBER":
                            if (!string.IsNullOrWhiteSpace(number) && !HasValidPropertyValue(number, validationModel))
                                return false;

                            break;
                        default:
                            Logging.LogError($"Unknown validation '{validationModel.PropertyName}' property.");
                            break;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// A model with no regex accepts any value. On failure the model's ErrorMessage is shown
        /// with an exclamation icon before false is returned, so the call waits until the user
        /// closes the box.
        /// </summary>
        protected virtual bool HasValidPropertyValue(string value, ValidationModel validationModel)
        {

            if (string.IsNullOrWhiteSpace(validationModel.ValidationRegexExpression) || ValidationHelper.PassesValidation(value, validationModel.ValidationRegexExpression))
            {
                return true;
            }

            System.Windows.Forms.MessageBox.Show(validationModel.ErrorMessage, ViewTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation);
            return false;
        }

        /// <summary>
        /// Item1 is the status text and Item2 the progress value. For ("Saving", 3), Progress
        /// becomes 3 and Status becomes "Saving (" plus the _DMF_P43_PleaseWait resource and
        /// "...)". Application.Current must exist for the resource lookup.
        /// </summary>
        protected virtual void Progress_ProgressChanged(object sender, (string, int) e)
        {
            Progress = e.Item2;
            Status = $"{e.Item1} ({Application.Current.Resources["_DMF_P43_PleaseWait"]}...)";
        }
    }
}
