using RallaVik.DMF.WPFExtensions.ExplorerModel;

namespace RallaVik.DMF.WPFExtensions.ViewModel
{
    /// <summary>A button of the backstage view, named after its command.</summary>
    public class BackstageButtonData : ButtonData
    {
        public string Name { get; set; }
    }
}
