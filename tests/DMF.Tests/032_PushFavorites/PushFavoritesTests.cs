using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Taxonomy;
using RallaVik.DMF.Extensibility.PushFavorites;
using RallaVik.DMF.PushFavorites;
using RallaVik.DMF.PushFavorites.Internal;
using RallaVik.DMF.PushFavorites.Management;
using Model = RallaVik.DMF.PushFavorites.Management.Model;
using RallaVik.DMF.WPFExtensions.Utilities;
using Xunit;
using Group = RallaVik.DMF.PushFavorites.Internal.Group;
using ServerCollection = DMFUtilities.ServerCollection;

namespace DMF.Tests.PushFavorites
{
    public class PushFavoritesTests : IClassFixture<DMF.Tests.WPFExtensions.ExtensionLicenceServiceStandIn>, IClassFixture<DMF.Tests.CommandExtensions.AadAuthServiceStandIn>,
        IClassFixture<RegistryServiceStandIn>
    {
        [ImportMany]
        public IEnumerable<Lazy<IRefreshableFavoritesProvider, IDictionary<string, object>>> FavoritesProviders { get; set; }

        [Fact]
        public void TheHostCatalog_FindsTheFavourites_AndDoesNotLoadThemWithoutTheirLicence()
        {
            ExtensibilityUtility.SatisfyImportsOnce(this);

            var favorites = Assert.Single(FavoritesProviders, i => (string)i.Metadata["Name"] == "Push Favorites").Metadata;
            Assert.Equal(true, favorites["RequiresLicence"]);
            Assert.Equal(true, favorites["ExcludesEvaluationLicence"]);
            Assert.Equal("8.6.127.0", favorites["MinSupportedVersion"]);

            Assert.DoesNotContain(FavoritesProviders.GetSupportedImports(), p => p is Favorites);
        }

        [Fact]
        public void GetFavorites_GroupsTheUsersSubscriptions_ByTheirFavouriteGroupTerm()
        {
            Site site = InMemoryFarm.AddSite("http://push.test", "Home", "STS#3");
            var context = new ClientContext("http://push.test");
            var termSet = TaxonomySession.GetTaxonomySession(context).GetDefaultSiteCollectionTermStore()
                .CreateGroup("Favourites", Guid.NewGuid()).CreateTermSet("Favourite groups", Guid.NewGuid(), 1033);
            Term projects = termSet.CreateTerm("Projects", 1033, Guid.NewGuid());

            List list = site.RootWeb.Lists.Add(new ListCreationInformation { Title = "Subscriptions", TemplateType = 100 });
            void Subscribe(string title, string url, string type, Term group)
            {
                ListItem item = list.AddItem(new ListItemCreationInformation());
                item["Title"] = title;
                item["mvSubscriptionUrl"] = new FieldUrlValue { Url = url, Description = title };
                item["mvFavoriteType"] = type;
                item["mvFavoriteGroup"] = group == null ? null : new TaxonomyFieldValue { Label = group.Name, TermGuid = group.Id.ToString() };
                item.Update();
            }
            Subscribe("Alpha matter", "http://push.test/sites/alpha/Documents", "Library", projects);
            Subscribe("Intranet", "http://push.test/sites/intranet", "Site", null);

            var servers = new ServerCollection();
            servers.Add(new RallaVik.DMF.ServiceTypes.Server { Title = "Push", path = new Uri("http://push.test"), IsLite = true, Subscriptions = true });
            ServerCollection.Current = servers;

            var groups = new Favorites().GetFavorites(true)?.Cast<Group>().ToList();

            var mine = Assert.Single(Assert.IsType<List<Group>>(groups));
            Assert.Equal("My subscriptions", mine.Name);
            var intranet = Assert.Single(mine.LiteFavorites.Values);
            Assert.Equal(("Intranet", "http://push.test/sites/intranet", FavoriteType.Site), (intranet.Name, intranet.Path, intranet.Type));
            var projectGroup = Assert.Single(mine.Groups.Values);
            Assert.Equal("Projects", projectGroup.Name);
            var alpha = Assert.Single(projectGroup.LiteFavorites.Values);
            Assert.Equal(("Alpha matter", "http://push.test/sites/alpha/Documents", FavoriteType.Library), (alpha.Name, alpha.Path, alpha.Type));
        }

        [Fact]
        public void GetFavorites_SameRootGroupOnTwoServers_KeepsTheGroupsOfTheSecondServer()
        {
            List Subscriptions(string url)
            {
                Site site = InMemoryFarm.AddSite(url, "Home", "STS#3");
                return site.RootWeb.Lists.Add(new ListCreationInformation { Title = "Subscriptions", TemplateType = 100 });
            }
            void Subscribe(List list, string title, string url, Term group)
            {
                ListItem item = list.AddItem(new ListItemCreationInformation());
                item["Title"] = title;
                item["mvSubscriptionUrl"] = new FieldUrlValue { Url = url, Description = title };
                item["mvFavoriteType"] = "Site";
                item["mvFavoriteGroup"] = group == null ? null : new TaxonomyFieldValue { Label = group.Name, TermGuid = group.Id.ToString() };
                item.Update();
            }
            Subscribe(Subscriptions("http://push-a.test"), "Intranet", "http://push-a.test/sites/intranet", null);
            List second = Subscriptions("http://push-b.test");
            Term projects = TaxonomySession.GetTaxonomySession(new ClientContext("http://push-b.test")).GetDefaultSiteCollectionTermStore()
                .CreateGroup("Favourites", Guid.NewGuid()).CreateTermSet("Favourite groups", Guid.NewGuid(), 1033).CreateTerm("Projects", 1033, Guid.NewGuid());
            Subscribe(second, "Beta matter", "http://push-b.test/sites/beta", projects);

            var servers = new ServerCollection();
            servers.Add(new RallaVik.DMF.ServiceTypes.Server { Title = "Push A", path = new Uri("http://push-a.test"), IsLite = true, Subscriptions = true });
            servers.Add(new RallaVik.DMF.ServiceTypes.Server { Title = "Push B", path = new Uri("http://push-b.test"), IsLite = true, Subscriptions = true });
            ServerCollection.Current = servers;

            var mine = Assert.Single(new Favorites().GetFavorites(true).Cast<Group>());
            Assert.Equal("Intranet", Assert.Single(mine.LiteFavorites.Values).Name);
            var projectGroup = Assert.Single(mine.Groups.Values);
            Assert.Equal(("Projects", "Beta matter"), (projectGroup.Name, Assert.Single(projectGroup.LiteFavorites.Values).Name));
        }

        [Fact]
        public async Task NewSubscription_SavedWhileTheServerFails_ShowsTheError()
        {
            Site site = InMemoryFarm.AddSite("http://push-new.test", "Home", "STS#3");
            ItemPropertiesViewModel Save() => new ItemPropertiesViewModel
            {
                ContentTypes = new Model.ContentTypeCollection(new Model.List { ParentWebUrl = "http://push-new.test" }, new Model.ContentType[0])
            };

            var failed = Save();
            await failed.CreateSubscriptionAsync();
            Assert.True(failed.LoadFailed);
            Assert.Contains("Subscriptions", failed.LastErrorMessage);

            site.RootWeb.Lists.Add(new ListCreationInformation { Title = "Subscriptions", TemplateType = 100 });
            var saved = Save();
            await saved.CreateSubscriptionAsync();
            Assert.False(saved.LoadFailed);
        }
    }
}
