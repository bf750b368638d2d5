using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Outlook
{
    [ComVisible(true)]
    [Guid("EFA1AF52-3739-486A-85C8-99B062A2EC97")]
    public interface IWorkflowRuleItem
    {
        string Location { get; set; }
        string WebAppUrl { get; set; }
        IDictionary<string, string> DefaultMetadata { get; set; }
    }
}
