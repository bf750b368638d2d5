using System.Collections.Generic;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.Extensibility.PEF;
using Microsoft.Office.Interop.Outlook;
using Newtonsoft.Json;
using RallaVik.DMF.Extensibility;

namespace RallaVik.DMF.OutlookShared
{
    /// <summary>
    /// Entry point to the running Outlook application, with the item and explorer collections the
    /// add-in works on.
    /// </summary>
    public interface IDmfAddInModule
    {
        Microsoft.Office.Interop.Outlook.Application Application { get; }

        IEnumerable<IOutlookItems> OutlookItems { get; }

        IEnumerable<IOutlookExplorer> OutlookExplorerObj { get; }
    }
}
