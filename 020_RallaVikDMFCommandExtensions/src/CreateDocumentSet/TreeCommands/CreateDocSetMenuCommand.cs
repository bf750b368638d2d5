using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using RallaVik.DMF.CommandExtensions.CreateDocumentSet.CreateDocSet;
using RallaVik.DMF.CommandExtensions.CreateDocumentSet.Utilities;
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Interop.Cache;

namespace RallaVik.DMF.CommandExtensions.CreateDocumentSet.TreeCommands
{
    /// <summary>
    /// The registered tree command: a submenu with one CreateDocSetWithFolderCommand per document set entry of
    /// DocSetWithFoldersConfiguration.xml (its menu text and document set name), read once.
    /// </summary>
    [DMFExtension(typeof(IExternalTreeCommandDefinition), Name = "Create Document Set With Folders",
        ConfigurationFiles = new[] { @"Extensions\CreateNewDocSet\DefaultConfiguration.xml", @"Extensions\CreateNewDocSet\DocSetWithFoldersConfiguration.xml" }, Version = "1.0.0.0")]
    public class CreateDocSetMenuCommand : DMFRoutedUICommand, IExternalTreeCommand
    {
        private static readonly List<IExternalTreeCommandDefinition> s_children = FoldersBuilder.GetDisplayName()
            .Select(entry => (IExternalTreeCommandDefinition)new CreateDocSetWithFolderCommand(entry.Key, entry.Value)).ToList();

        protected override DMFCache CanExecuteCache => CommandUtility.CanExecuteCache;
        public Image Icon { get; }
        public TreeModes AvailableInModes => TreeModes.SharePoint | TreeModes.Favourites;
        public TreeItemTypes SupportedItemTypes => TreeItemTypes.Library | TreeItemTypes.Folder;
        public BasePermissions RequiredPermissions => BasePermissions.AddListItems;
        public bool ExplicitlyDisabled => false;
        public IExternalTreeCommand Command => this;
        // The parent only opens the submenu; its children do the work.
        public CanExecuteRoutedEventHandler CommandCanExecute => (sender, args) => { };
        public ExecutedRoutedEventHandler CommandExecuted => (sender, args) => { };
        public string InsertBefore => "CreateDocumentSet";
        public string InsertAt => null;
        public InsertPosition InsertPosition => InsertPosition.Before;
        public IEnumerable<IExternalTreeCommandDefinition> Children => s_children;
        public string InsertParent => null;

        public CreateDocSetMenuCommand() : base(Application.Current.Resources["_DMF__CreateDocumentSet"].ToString(), nameof(CreateDocSetMenuCommand), typeof(CreateDocSetMenuCommand))
        {
            Icon = CommonCommandUtility.GetDpiAwareIcon("CreateDocumentSet/Images", "Folder.png", "Folder@2x.png", "Folder@3x.png", "Folder@4x.png");
        }

        string IDMFCommand.Name => Name;
        string IDMFCommand.Text { get => Text; set => Text = value; }
        InputGestureCollection IDMFCommand.InputGestures => InputGestures;
    }
}
