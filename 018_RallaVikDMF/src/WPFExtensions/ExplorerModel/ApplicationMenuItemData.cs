/*
 * Menu item data whose constructors pass the isApplicationMenu flag to MenuItemData, defaulting it
 * to false.
 */
namespace RallaVik.DMF.WPFExtensions.ExplorerModel
{
   public class ApplicationMenuItemData : MenuItemData
   {
      public ApplicationMenuItemData() : this(false)
      {
      }

      public ApplicationMenuItemData(bool isApplicationMenu)
         : base(isApplicationMenu)
      {
         
      }
   }
}
