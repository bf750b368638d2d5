using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.ServiceModel;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.TreeView;
using Xunit;

namespace DMF.Tests.WPFExtensions
{
    /// <summary>ILocalDMFServiceNoCallBack as far as a term set node's terms and a library's folders go (same contract name and namespace).</summary>
    [ServiceContract(Name = "ILocalDMFServiceNoCallBack", Namespace = "http://vendor.example/localservices")]
    [ServiceKnownType("GetKnownTypes", typeof(RallaVik.DMF.ServiceTypes.KnownTypes))]
    public interface ITermsService
    {
        [OperationContract]
        bool CheckReady();

        [OperationContract]
        List<miveRenTerm> GetNavigationTermsFromTS(miveRenTermSet parentTermSet);

        [OperationContract]
        List<miveRenFolder> GetListFolders(ImvSPList list, bool showall);
    }

    /// <summary>
    /// Serves one term, named after the term set it was asked about, on PipeDMFCache. While it runs, a process named
    /// RallaVik.DMF.LocalService (a copy of sh) runs too unless one already does, so the client starts no launcher.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public sealed class TermsServiceStandIn : ITermsService, IDisposable
    {
        private readonly ServiceHost _host;
        private readonly Process _service;

        public TermsServiceStandIn()
        {
            if (Process.GetProcessesByName("RallaVik.DMF.LocalService").Length == 0)
            {
                _service = ProgramRunner.StartLocalServiceNamesake();
            }

            _host = new ServiceHost(this);
            LocalServiceChannel.SupportTaskOperations(_host.AddServiceEndpoint(typeof(ITermsService), LocalServiceChannel.CreateBinding("http://rallavik.com.au/localservices"),
                LocalServiceChannel.GetAddress("PipeDMFCache")));
            _host.Open();
        }

        public bool CheckReady() => true;

        public List<miveRenTerm> GetNavigationTermsFromTS(miveRenTermSet parentTermSet) =>
            new List<miveRenTerm> { new miveRenTerm { Name = parentTermSet.Name + ": Finance", Children = 2 } };

        public List<miveRenFolder> GetListFolders(ImvSPList list, bool showall) =>
            new List<miveRenFolder> { new miveRenFolder { DisplayText = ((miveRenList)list).DisplayText + " 2024" } };

        public void Dispose()
        {
            _host.Abort();
            if (_service != null && !_service.HasExited)
            {
                _service.Kill();
                _service.WaitForExit();
            }
        }
    }

    /// <summary>
    /// Which plug-in tree commands a node's context menu offers (ExternalTreeCommandRule), and a term set node loading its
    /// terms through the local service (the WPF types its view-model holds load under Mono from bin/monogac).
    /// </summary>
    public class TreeTests : IClassFixture<TermsServiceStandIn>, IClassFixture<RegistryServiceStandIn>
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

        [Fact]
        public void ATermSetNodeLoadsItsTermsFromTheLocalService()
        {
            var termSet = new TermSetVM(new miveRenTermSet { Name = "Department" }, null);

            termSet.LoadChildren();

            var term = Assert.IsType<TermVM>(Assert.Single(termSet.Children));
            Assert.Equal("Department: Finance", term.Name);
            Assert.True(term.HasChildren);
            Assert.Same(termSet, term.Parent);
        }

        [Fact]
        public void ALibraryNodeLoadsItsFoldersFromTheLocalService()
        {
            var library = new ListVM(new miveRenList { DisplayText = "Invoices", Children = 1 }, null);

            library.LoadChildren();

            var folder = Assert.IsType<FolderVM>(Assert.Single(library.Children));
            Assert.Equal("Invoices 2024", folder.Name);
            Assert.Same(library, folder.Parent);
        }
    }
}
