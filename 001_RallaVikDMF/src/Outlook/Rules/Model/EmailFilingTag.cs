/*
 * Bindable entry for one filing tag: the save path, tag and name info are fixed at construction,
 * and only IsSelected changes, raising PropertyChanged so a bound view can update its selection.
 */
using System.ComponentModel;

using System.Runtime.CompilerServices;



namespace RallaVik.DMF.Outlook.Rules.Model

{

    public class EmailFilingTag : INotifyPropertyChanged

    {

        private bool _isSelected;



        public string SavePath { get; }



        public string Tag { get; }



        public string NameInfo { get; }



        public bool IsSelected

        {

            get => _isSelected;

            set

            {

                _isSelected = value;

                // Raised on every set, even when the value does not change.
                OnPropertyChanged(nameof(IsSelected));

            }

        }



        public EmailFilingTag(string savePath, string tag, string nameInfo)

        {

            SavePath = savePath;

            Tag = tag;

            NameInfo = nameInfo;

        }



        public event PropertyChangedEventHandler PropertyChanged;



        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)

        {

            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

        }

    }

}
