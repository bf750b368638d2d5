using System;
using System.ComponentModel;
using System.Windows.Input;

namespace RallaVik.DMF.WPFExtensions.ExplorerModel
{
   /// <summary>
   /// Base of the ribbon control view models: the label, image, tool tip, key tip and command a
   /// ribbon control binds to.
   /// </summary>
   public class ControlData : INotifyPropertyChanged
   {
      public string Label { get; set; }

      public Uri LargeImage { get; set; }

      public string ToolTipTitle { get; set; }

      public string ToolTipDescription { get; set; }

      public string KeyTip { get; set; }

      public ICommand Command { get; set; }

      public event PropertyChangedEventHandler PropertyChanged;

      protected void OnPropertyChanged(PropertyChangedEventArgs e)
      {
         PropertyChanged?.Invoke(this, e);
      }
   }

   public class MenuButtonData : ControlData
   {
   }

   public class MenuItemData : MenuButtonData
   {
      public MenuItemData(bool isApplicationMenu)
      {
         IsApplicationMenu = isApplicationMenu;
      }

      /// <summary>Whether the item sits in the application menu rather than in a tab.</summary>
      public bool IsApplicationMenu { get; }
   }

   public class SplitMenuItemData : MenuItemData
   {
      public SplitMenuItemData(bool isApplicationMenu)
         : base(isApplicationMenu)
      {
      }
   }

   public class TabData
   {
      public string Header { get; set; }
   }
}
