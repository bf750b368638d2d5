/*
 * Combo box model that reuses MenuButtonData unchanged, adding only a constructor.
 */
namespace RallaVik.DMF.WPFExtensions.ExplorerModel
{
   public class ComboBoxData : MenuButtonData
   {
      public ComboBoxData()
      {
      }
   }
}
