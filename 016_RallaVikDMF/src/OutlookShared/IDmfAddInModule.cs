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

        /// <summary>The backstage saves run for, and the events that report them.</summary>
        DMFOutlookCore.BackstageContext BackstageContext { get; }

        BackstageEvents BackstageEvents { get; }

        /// <summary>Client the personal rules engine calls (RulesManagerFactory).</summary>
        object RestClient { get; }

        /// <summary>The DMF web service; PEF predictions go through IDmfWebServicesV2Extended.</summary>
        object DMFService { get; }

        DMFOutlookCore.clsOutlookExplorer ExplorerCode { get; }

        DMFOutlookCore.EmailRulesOptions EmailRulesOptions { get; }
    }
}
