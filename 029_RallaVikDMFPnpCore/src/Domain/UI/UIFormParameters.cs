/*
 * A form parameter type that adds only a parameterless constructor to BaseParameters.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.SP;

namespace RallaVik.DMF.PnpCore.Domain.UI
{
    public class UIFormParameters: BaseParameters
    {
        public UIFormParameters() { }
    }
}
