/*
 * Adds one parent entry to the host tree's command menu and puts a set of child commands under it:
 * features, site and library creation, export and team creation. The static constructor builds the
 * list of children once and shares it. It chooses each child by weighing three sources: registry
 * policy settings, a support XML policy file and, if the registry values are not all valid, the
 * functions XML policy files. Each instance provides the icon, menu position and supported tree
 * modes and item types. The can-execute handler turns the entry on only when children exist and a
 * permission check passes, using a cache that all instances share.
 */
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Interop;
using RallaVik.Solutions.Provisioning.Domain;
using RallaVik.Solutions.Provisioning.Helpers;
using RallaVik.Solutions.Provisioning.Internal;
using System;
using System.Collections.Generic;
using System.Linq;
using DMF_PnpCore = RallaVik.DMF.PnpCore;
using Paths = RallaVik.Solutions.Provisioning.Shared.Domain.Paths;
using System.Windows.Input;
using Image = System.Windows.Controls.Image;
using SPO_Data = RallaVik.Solutions.Provisioning.Shared.Domain.Data;

namespace RallaVik.Solutions.Provisioning.TreeCommands
{
    // inside the namespace, so that the namespace RallaVik.DMF does not hide it
    using DMF = RallaVik.DMF.PnpCore.Domain.Settings;

    /// <summary>
    /// Every name in ConfigurationFiles is a const below, because attribute arguments must be
    /// compile-time constants.
    /// </summary>
    [DMFExtension(
        extends: typeof(RallaVik.DMF.Extensibility.Commands.IExternalTreeCommandDefinition),
        uniqueName: typeof(Provision),
        Name = "RallaVik Solutions Provisioning",
        Author = "RallaVik",
        ConfigurationFiles = new string[]
        {
            Bundles_File,
            Functions_File,
            Packages_File,
            RuleUI_File,
            UI_File,
            MV_Channel_File,
            MV_DeleteSiteLists_File,
            MV_FindSiteLists_File,
            MV_SiteCollections_File,
            MV_SiteContentTypes_AdditionalSettings_File,
            MV_SiteListContents_File,
            MV_SiteListItems_File,
            MV_SiteLists_AdditionalSettings_File,
            MV_SiteLists_CalculatedColumns_File,
            MV_SiteLists_ColumnDefaultValues_File,
            MV_SiteLists_ContentTypes_AddColumns_File,
            MV_SiteLists_ContentTypes_HideColumns_File,
            MV_SiteLists_ContentTypes_RequiredColumns_File,
            MV_SiteLists_DeleteContentTypes_File,
            MV_SiteLists_DeleteViews_File,
            MV_Sites_File,
            MV_Teams_File,
            PnP_SiteColumns_File,
            PnP_SiteContentTypes_File,
            PnP_SiteCollectionFeatures_File,
            PnP_SiteLists_File,
            PnP_TermSets_File,
            Search_SearchConfigurations_File
        },
        MinSupportedVersion = "8.9.634"
    )]
    public class Provision : RoutedUICommand, IExternalTreeCommand
    {
        public Image Icon { get; private set; }

        // Paths are relative and built by joining consts, so MV_Folder + "Channels.xml" gives
        // Extensions\MIVEREN\MV\Channels.xml; a new file needs both a const here and an entry in
        // the attribute list.
        public const string Extensions_Folder = @"Extensions\MIVEREN\";
        public const string Bundles_File = Extensions_Folder + @"Bundles.xml";
        public const string Functions_File = Extensions_Folder + @"Functions.xml";
        public const string Packages_File = Extensions_Folder + @"Packages.xml";
        public const string RuleUI_File = Extensions_Folder + @"RuleUI.xml";
        public const string UI_File = Extensions_Folder + @"UI.xml";


        public const string MV_Folder = Extensions_Folder + @"MV\";
        public const string MV_Channel_File = MV_Folder + @"Channels.xml";
        public const string MV_DeleteSiteLists_File = MV_Folder + @"DeleteSiteLists.xml";
        public const string MV_FindSiteLists_File = MV_Folder + @"FindSiteLists.xml";
        public const string MV_SiteCollections_File = MV_Folder + @"SiteCollections.xml";
        public const string MV_SiteContentTypes_AdditionalSettings_File = MV_Folder + @"SiteContentTypes_AdditionalSettings.xml";
        public const string MV_SiteListContents_File = MV_Folder + @"SiteListContents.xml";
        public const string MV_SiteListItems_File = MV_Folder + @"SiteListItems.xml";
        public const string MV_SiteLists_AdditionalSettings_File = MV_Folder + @"SiteLists_AdditionalSettings.xml";
        public const string MV_SiteLists_CalculatedColumns_File = MV_Folder + @"SiteLists_CalculatedColumns.xml";
        public const string MV_SiteLists_ColumnDefaultValues_File = MV_Folder + @"SiteLists_ColumnDefaultValues.xml";
        public const string MV_SiteLists_ContentTypes_AddColumns_File = MV_Folder + @"SiteLists_ContentTypes_AddColumns.xml";
        public const string MV_SiteLists_ContentTypes_HideColumns_File = MV_Folder + @"SiteLists_ContentTypes_HideColumns.xml";
        public const string MV_SiteLists_ContentTypes_RequiredColumns_File = MV_Folder + @"SiteLists_ContentTypes_RequiredColumns.xml";
        public const string MV_SiteLists_DeleteContentTypes_File = MV_Folder + @"SiteLists_DeleteContentTypes.xml";
        public const string MV_SiteLists_DeleteViews_File = MV_Folder + @"SiteLists_DeleteViews.xml";
        public const string MV_Sites_File = MV_Folder + @"Sites.xml";
        public const string MV_Teams_File = MV_Folder + @"Teams.xml";

        public const string PnP_Folder = Extensions_Folder + @"PnP\";
        public const string PnP_SiteColumns_File = PnP_Folder + @"SiteColumns.xml";
        public const string PnP_SiteContentTypes_File = PnP_Folder + @"SiteContentTypes.xml";
        public const string PnP_SiteCollectionFeatures_File = PnP_Folder + @"SiteCollectionFeatures.xml";
        public const string PnP_SiteLists_File = PnP_Folder + @"SiteLists.xml";
        public const string PnP_TermSets_File = PnP_Folder + @"TermSets.xml";

        public const string Search_Folder = Extensions_Folder + @"Search\";
        public const string Search_SearchConfigurations_File = Search_Folder + @"SearchConfigurations.xml";

        // Static, so every Provision instance shares one cache, which is passed to each permission
        // check in OnCommandCanExecute.
        private static readonly Cache _cache = new Cache(typeof(Provision), 8d);
        // Stays null if every registry policy is disabled or if an exception is thrown before it
        // is assigned; OnCommandCanExecute and Children must allow for null.
        private static readonly List<IExternalTreeCommandDefinition> children;

        // Any exception is caught and logged rather than escaping, because an exception escaping a
        // static constructor would make the whole type unusable with a
        // TypeInitializationException.
        static Provision()
        {
            try
            {
                RegistryPolicySettings registry_PolicySettings = new RegistryPolicySettings();
                // Returning here leaves children null, so the parent command can never execute.
                if (registry_PolicySettings.AreAll_Disabled())
                    return;

                children = new List<IExternalTreeCommandDefinition>();

                // Children are added in this order, so this order is the order the menu shows them
                // in.
                List<IMenuCommand> menuCommands = new List<IMenuCommand>()
                {
                    new AddWebApplicationFeatures(),
                    new AddSiteCollectionFeatures(),
                    new AddSiteFeatures(),
                    new AddLibraryFeatures(),

                    new CreateSiteCollectionCommand(),
                    new CreateChannelCommand(),
                    new CreateSiteCommand(),
                    new CreateLibraryCommand(),
                    new CreateLibraryFromTemplateCommand(),

                    new ExportCommand(),

                    new CreateTeamCommand()
                };

                DMF.PolicySettings support_Xml_PolicySettings = DMF_PnpCore.Helpers.XmlDataHelper.Load_Support_PolicySettings(Paths.FilePaths.Support_Functions_FilePath);
                // Keys are upper-cased so lookups ignore case; two settings whose names differ
                // only by case make ToDictionary throw, which the outer catch logs, leaving
                // children empty.
                Dictionary<string, DMF.PolicySetting> support_Xml_PolicySettings_HashByName = support_Xml_PolicySettings.IsPopulated ?
                    support_Xml_PolicySettings.Settings.ToDictionary(setting => setting.Name.ToUpper(), setting => setting) :
                    new Dictionary<string, DMF.PolicySetting>();

                // When every registry value is valid, an entry in the support XML overrides the
                // registry. For example, an entry with Enabled false hides a command even when the
                // registry enables it.
                if(registry_PolicySettings.DoAll_HaveValidValues())
                {
                    foreach (IMenuCommand menuCommand in menuCommands)
                    {
                        string policySetting_Name = menuCommand.GetPolicySettingName();
                        string policySetting_Name_Upper = policySetting_Name.ToUpper();

                        if (support_Xml_PolicySettings_HashByName.ContainsKey(policySetting_Name_Upper))
                        {
                            if (support_Xml_PolicySettings_HashByName[policySetting_Name_Upper].Enabled)
                                children.Add(menuCommand);
                        }
                        else if (registry_PolicySettings.IsEnabled(policySetting_Name))
                            children.Add(menuCommand);
                    }
                }
                else
                {
                    // When some registry values are invalid, the functions XML policy files are
                    // added as a last source.
                    Filter_Commands_FallingBack_To_Xml_PolicySettings(menuCommands,
                                                                      registry_PolicySettings,
                                                                      support_Xml_PolicySettings_HashByName);
                }
            }
            catch (Exception exception)
            {
                Logging.LogError(exception);
            }
        }

        // Checks three sources in order and uses the first that applies: an entry in the support
        // XML decides on its Enabled flag; otherwise a registry value decides if one exists;
        // otherwise the command is added unless the functions XML marks it IsDisabled. A command
        // found in none of the three is therefore added.
        private static void Filter_Commands_FallingBack_To_Xml_PolicySettings(List<IMenuCommand> menuCommands, RegistryPolicySettings registry_PolicySettings, Dictionary<string, DMF.PolicySetting> support_Xml_PolicySettings_HashByName)
        {
            try
            {
                // The two paths cover the Template and Invitation data types; both sets of
                // settings are merged into one collection of policies.
                DMF.PolicySettings policySettings = DMF_PnpCore.Helpers.XmlDataHelper.LoadPolicySettings(Paths.FilePaths.FunctionsFilePath(SPO_Data.DataType.Template, false), Paths.FilePaths.FunctionsFilePath(SPO_Data.DataType.Invitation, false));
                // Keys are upper-cased here too, so all three sources match names the same way,
                // ignoring case.
                Dictionary<string, DMF.PolicySetting> xml_PolicySettings_HashByName = policySettings.IsPopulated ?
                    policySettings.Settings.ToDictionary(setting => setting.Name.ToUpper(), setting => setting) :
                   new Dictionary<string, DMF.PolicySetting>();

                foreach (IMenuCommand menuCommand in menuCommands)
                {
                    string policySetting_Name = menuCommand.GetPolicySettingName();
                    string policySetting_Name_Upper = policySetting_Name.ToUpper();

                    if (support_Xml_PolicySettings_HashByName.ContainsKey(policySetting_Name_Upper))
                    {
                        if (support_Xml_PolicySettings_HashByName[policySetting_Name_Upper].Enabled)
                            children.Add(menuCommand);
                    }
                    else if (registry_PolicySettings.HasValue(policySetting_Name))
                    {
                        if (registry_PolicySettings.IsEnabled(policySetting_Name))
                            children.Add(menuCommand);
                    }
                    else if (!xml_PolicySettings_HashByName.ContainsKey(policySetting_Name_Upper) ||
                             !xml_PolicySettings_HashByName[policySetting_Name_Upper].IsDisabled)
                        children.Add(menuCommand);
                }
            }
            catch (Exception exception)
            {
                // Commands added before the failure stay in children, so a partial list is
                // possible.
                Logging.LogError(exception);
            }
        }


        // Name and text both come from nameof(Provision), and owner type Provision ties routing to
        // this class.
        public Provision() : base(nameof(Provision), nameof(Provision), typeof(Provision))
        {
            Icon = TreeViewCommandHelper.GetIcon("Images/Provision2_16x16.png");
            TreeViewCommandHelper.SetSecurityProtocol();
        }

        // On every early return args.CanExecute keeps its default of false, so the entry stays
        // disabled.
        private void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            if (!TreeViewCommandHelper.ValidateCanExecuteArgs(args, out IDMFTreeView tree))
                return;

            if (children == null || children.Count == 0)
                return;

            // The whole permission decision is made here, so RequiredPermissions can stay
            // EmptyMask.
            args.CanExecute = PermissionChecker.CanProvisionExecute(tree, children, _cache);
        }

        // Executing the parent does nothing; the work is done by the child commands.
        private void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args) { }

        // The entry shows only in the SharePoint and Favourites tree modes.
        public TreeModes AvailableInModes =>
            TreeModes.SharePoint |
            TreeModes.Favourites;

        public TreeItemTypes SupportedItemTypes =>
            TreeItemTypes.WebApplication |
            TreeItemTypes.SiteCollection |
            TreeItemTypes.Site |
            TreeItemTypes.Library |
            TreeItemTypes.HubSite;

        // An empty mask leaves permission checking to PermissionChecker in OnCommandCanExecute.
        public BasePermissions RequiredPermissions => BasePermissions.EmptyMask;

        public bool ExplicitlyDisabled => false;

        public IExternalTreeCommand Command => this;

        public CanExecuteRoutedEventHandler CommandCanExecute => OnCommandCanExecute;

        public ExecutedRoutedEventHandler CommandExecuted => OnCommandExecuted;

        // The entry is placed just before the command named "CreateLibrary"; InsertPosition.Before
        // agrees with this, and InsertAt and InsertParent stay null.
        public string InsertBefore => "CreateLibrary";

        public string InsertAt => null;

        public InsertPosition InsertPosition => InsertPosition.Before;

        // Returns the shared static list, so it is null in the cases where the static constructor
        // never assigned it.
        public IEnumerable<IExternalTreeCommandDefinition> Children => children;

        public string InsertParent => null;

        // These explicit interface members forward to the Name, Text and InputGestures inherited
        // from RoutedUICommand, so the host and WPF see the same values.
        string IDMFCommand.Name => Name;

        string IDMFCommand.Text { get => Text;
                                  set => Text = value;
                                }

        InputGestureCollection IDMFCommand.InputGestures => InputGestures;
    }
}
