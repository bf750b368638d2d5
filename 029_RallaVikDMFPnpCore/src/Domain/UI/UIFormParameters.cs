using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Provisioning;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Extensions;

namespace RallaVik.DMF.PnpCore.Domain.UI
{
    /// <summary>
    /// All state comes from BaseParameters.
    /// </summary>
    public class UIFormParameters: BaseParameters
    {
        public UIFormParameters() { }
    }
}
