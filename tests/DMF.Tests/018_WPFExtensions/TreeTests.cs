using RallaVik.DMF.Extensibility;
using RallaVik.DMF.WPFExtensions.TreeView;
using Xunit;

namespace DMF.Tests.WPFExtensions
{
    /// <summary>
    /// Which plug-in tree commands a node's context menu offers (ExternalTreeCommandRule). The tree view-models themselves
    /// derive from TreeItemVM, which holds a WPF TreeViewItem, so Mono cannot load them; only this rule is plain code.
    /// </summary>
    public class TreeTests
    {
        // The shapes of the plug-ins' commands: 020 NewLibrary (sites, two modes), 020 UpdateLibrary (libraries), 036 Provision (site collections).
        private const TreeModes SharePointAndFavourites = TreeModes.SharePoint | TreeModes.Favourites;
        private const TreeItemTypes Sites = TreeItemTypes.SiteCollection | TreeItemTypes.Site;

        [Theory]
        [InlineData(TreeMode.SharePoint, TreeItemTypes.Site)]
        [InlineData(TreeMode.SharePoint, TreeItemTypes.SiteCollection)]
        [InlineData(TreeMode.Favourites, TreeItemTypes.Site)]
        public void ShownForASupportedNodeTypeInASupportedMode(TreeMode mode, TreeItemTypes nodeType)
        {
            Assert.True(ExternalTreeCommandRule.IsShownFor(SharePointAndFavourites, Sites, mode, nodeType));
        }

        [Theory]
        [InlineData(TreeMode.Recents, TreeItemTypes.Site)]
        [InlineData(TreeMode.Search, TreeItemTypes.SiteCollection)]
        [InlineData(TreeMode.AddFavourite, TreeItemTypes.Site)]
        public void HiddenInAModeTheCommandIsNotAvailableIn(TreeMode mode, TreeItemTypes nodeType)
        {
            Assert.False(ExternalTreeCommandRule.IsShownFor(SharePointAndFavourites, Sites, mode, nodeType));
        }

        [Theory]
        [InlineData(TreeItemTypes.Library)]
        [InlineData(TreeItemTypes.Folder)]
        [InlineData(TreeItemTypes.WebApplication)]
        [InlineData(TreeItemTypes.HubSite)]
        public void HiddenOnANodeTypeTheCommandDoesNotSupport(TreeItemTypes nodeType)
        {
            Assert.False(ExternalTreeCommandRule.IsShownFor(SharePointAndFavourites, Sites, TreeMode.SharePoint, nodeType));
        }

        [Fact]
        public void NodesWithoutATypeAndATreeWithoutAModeOfferNothing()
        {
            // Favourite groups, roots and placeholders have no type; even a command for every type and mode skips them.
            Assert.False(ExternalTreeCommandRule.IsShownFor(TreeModes.All, TreeItemTypes.All, TreeMode.Favourites, TreeItemTypes.None));
            Assert.False(ExternalTreeCommandRule.IsShownFor(TreeModes.All, TreeItemTypes.All, TreeMode.None, TreeItemTypes.Library));
        }

        [Fact]
        public void AllModesAndAllTypesCoverEveryTypedNodeInEveryMode()
        {
            foreach (var mode in new[] { TreeMode.SharePoint, TreeMode.Favourites, TreeMode.AddFavourite, TreeMode.Recents, TreeMode.Search })
            {
                Assert.True(ExternalTreeCommandRule.IsShownFor(TreeModes.All, TreeItemTypes.All, mode, TreeItemTypes.DocumentSet));
            }
        }

        [Fact]
        public void ALibraryCommandShowsOnLibrariesOnly()
        {
            Assert.True(ExternalTreeCommandRule.IsShownFor(SharePointAndFavourites, TreeItemTypes.Library, TreeMode.Favourites, TreeItemTypes.Library));
            Assert.False(ExternalTreeCommandRule.IsShownFor(SharePointAndFavourites, TreeItemTypes.Library, TreeMode.Favourites, TreeItemTypes.Folder));
        }
    }
}
