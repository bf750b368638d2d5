using System.Windows;
using System.Windows.Automation.Peers;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>
    /// The UI Automation peer of the DMF windows: a window peer that names its class "DMFWindow".
    /// </summary>
    public class DMFWindowAutomationPeer : WindowAutomationPeer
    {
        public DMFWindowAutomationPeer(Window owner)
            : base(owner)
        {
        }

        protected override string GetClassNameCore() => "DMFWindow";
    }
}
