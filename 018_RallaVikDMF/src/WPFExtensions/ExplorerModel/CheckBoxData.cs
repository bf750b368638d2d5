/*
 * Check box model that adds an IsChecked flag to ControlData and reports each change through the
 * inherited OnPropertyChanged.
 */
using System.ComponentModel;

namespace RallaVik.DMF.WPFExtensions.ExplorerModel
{
   public class CheckBoxData : ControlData
   {
      private bool _isChecked;

      public bool IsChecked
      {
         get { return _isChecked; }
         set
         {
            // Assigning the current value again raises no event.
            if (_isChecked != value)
            {
               _isChecked = value;
               OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsChecked)));
            }
         }
      }

      public CheckBoxData()
      {
      }
   }
}
