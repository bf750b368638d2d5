/*
 * Bindable model of a contextual tab group: a header, a visibility flag and a lazily created
 * collection of TabData. Header and IsVisible raise PropertyChanged only when the new value
 * differs from the old one, so repeated assignments stay silent.
 */
using System.Collections.ObjectModel;
using System.ComponentModel;


namespace RallaVik.DMF.WPFExtensions.ExplorerModel
{
   public class ContextualTabGroupData : INotifyPropertyChanged
   {
      private string _header;

      private bool _isVisible;

      private ObservableCollection<TabData> _tabDataCollection;

      /// <summary>
      /// Starts with a null header; because that equals the field's initial value, no event is
      /// raised.
      /// </summary>
      public ContextualTabGroupData()
         : this(null)
      {
      }

      public ContextualTabGroupData(string header)
      {
         Header = header;
      }


      public string Header
      {
         get { return _header; }
         set
         {
            if (_header != value)
            {
               _header = value;
               OnPropertyChanged(new PropertyChangedEventArgs(nameof(Header)));
            }
         }
      }


      public bool IsVisible
      {
         get { return _isVisible; }
         set
         {
            if (_isVisible != value)
            {
               _isVisible = value;
               OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsVisible)));
            }
         }
      }
      
      /// <summary>
      /// Created on first read and kept afterwards, so it is never null; edits to it raise its own
      /// CollectionChanged, not PropertyChanged.
      /// </summary>
      public ObservableCollection<TabData> TabDataCollection => _tabDataCollection ?? (_tabDataCollection = new ObservableCollection<TabData>());

      #region INotifyPropertyChanged Members

      public event PropertyChangedEventHandler PropertyChanged;

      private void OnPropertyChanged(PropertyChangedEventArgs e)
      {
         // Copying the delegate first means a handler removed on another thread between the check
         // and the call cannot cause a null invocation.
         PropertyChangedEventHandler handler = PropertyChanged;
         if(handler != null)
            handler(this, e);
      }

      #endregion
   }
}
