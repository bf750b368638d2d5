/*
 * Represents one entry in the mode list: a ViewMode identifier, the command to run when the entry
 * is chosen, and an availability flag. ShallowCopy returns a new item that shares the same command
 * reference, so changing the copy's flag leaves the original alone.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Input;
using RallaVik.DMF.WPFExtensions.Windows;

namespace RallaVik.DMF.WPFExtensions.Controls.ModeSelector
{
    public class ModeItem : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        public ViewMode ModeIdentifier { get; set; }
        public ICommand Command { get; set; }
        private bool _isAvailable = true;
        public bool IsAvailable
        {
            get { return _isAvailable; }
            set
            {
                // Setting the current value returns early, so it raises no PropertyChanged.
                if (_isAvailable == value)
                {
                    return;
                }
                _isAvailable = value;
                OnPropertyChanged();
            }
        }

        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        public ModeItem ShallowCopy()
        {
            return new ModeItem
            {
                ModeIdentifier = ModeIdentifier,
                Command = Command,
                IsAvailable = IsAvailable
            };
        }
    }
}
