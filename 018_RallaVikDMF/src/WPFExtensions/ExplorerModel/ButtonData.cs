/*
 * Button model that adds nothing to ControlData beyond a parameterless constructor.
 */
namespace RallaVik.DMF.WPFExtensions.ExplorerModel
{
   public class ButtonData : ControlData
   {
      public ButtonData()
      {
      }
   }
}
