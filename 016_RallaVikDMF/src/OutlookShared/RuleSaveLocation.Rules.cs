using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.OutlookShared
{
    /// <summary>
    /// Save locations of filing by rules (EmailFilingJob): a PEF destination list, or one of the two
    /// markers a personal rule gives (prompt the user / file automatically).
    /// </summary>
    internal partial class RuleSaveLocation
    {
        public static readonly RuleSaveLocation PromptUser = new RuleSaveLocation { PromptsUser = true };
        public static readonly RuleSaveLocation AutoFile = new RuleSaveLocation();

        public RuleSaveLocation()
        {
        }

        public RuleSaveLocation(string listName, string listId, string serverRelativeUrl, Server server, string serviceTypeName, bool isInteractive, bool canOverwriteDuplicates)
        {
            DestinationListName = listName;
            DestinationListId = listId;
            ServerUrl = server?.URL;
            WebApp = ServerUrl;
            Path = ServerUrl?.TrimEnd('/') + "/" + serverRelativeUrl?.TrimStart('/');
            ServiceTypeName = serviceTypeName;
            IsInteractive = isInteractive;
            CanOverwriteDuplicates = canOverwriteDuplicates;
        }

        public bool PromptsUser { get; private set; }
        public string DestinationListName { get; set; }
        public string DestinationListId { get; set; }
        public string ServerUrl { get; set; }
        public string ServiceTypeName { get; set; }
        public bool IsInteractive { get; set; }
        public bool CanOverwriteDuplicates { get; set; }
    }
}
