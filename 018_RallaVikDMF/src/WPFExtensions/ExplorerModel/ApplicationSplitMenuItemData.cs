/*
 * Split menu item data whose constructors forward the isApplicationMenu flag to SplitMenuItemData,
 * passing false when none is given.
 */
namespace RallaVik.DMF.WPFExtensions.ExplorerModel
{
   public class ApplicationSplitMenuItemData : SplitMenuItemData
   {
      public ApplicationSplitMenuItemData() : this(false)
      {
      }

      public ApplicationSplitMenuItemData(bool isApplicationMenu)
         : base(isApplicationMenu)
      {
         
      }
   }
}
