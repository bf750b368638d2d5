using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.PnpCore;
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Data;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Interfaces;
using Xunit;
using IHttpClientFactory = RallaVik.Solutions.Provisioning.Interfaces.IHttpClientFactory;

namespace DMF.Tests.Provisioning
{
    public class ProvisioningStepTests
    {
        /// <summary>CSOM goes to the in-memory farm; of SharePoint REST only the root web lookup is answered, from the farm.</summary>
        internal class Factories : IClientContextFactory, IHttpClientFactory
        {
            public ClientContext CreateClient(string url) => new ClientContext(url);
            public HttpClient CreateSharePointClient(string url) => new HttpClient(new RootWebAnswer());
            public HttpClient CreateGraphClient(string url) => throw new NotSupportedException();
        }

        private class RootWebAnswer : HttpMessageHandler
        {
            protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
            {
                string webUrl = request.RequestUri.AbsoluteUri.Replace("/_api/site/RootWeb/Url", string.Empty);
                Site site = InMemoryFarm.Sites.Where(s => webUrl.StartsWith(s.Url, StringComparison.OrdinalIgnoreCase)).OrderByDescending(s => s.Url.Length).First();
                return Task.FromResult(new HttpResponseMessage(HttpStatusCode.OK) { Content = new StringContent("{\"d\":{\"Url\":\"" + site.Url + "\"}}") });
            }
        }

        /// <summary>The signed built-in master files: one package whose option creates a site.</summary>
        private static string MasterFile(string parameterName)
        {
            switch (parameterName.Replace("_FilePath", string.Empty))
            {
                case "packages": return "<Catalogue><Package Key=\"TEST\"><Option Key=\"SITE\"><Component Key=\"TEST_SITES\" /></Option></Package></Catalogue>";
                case "sites": return "<RallaVik><Component Key=\"TEST_SITES\"><Site Title=\"Projects\" UrlSegment=\"work\" BaseSiteTemplate=\"STS#3\" /></Component></RallaVik>";
                case "siteColumns": case "siteContentTypes": case "siteCollectionFeatures": case "siteLists": case "termSets":
                    return "<pnp:Provisioning xmlns:pnp=\"http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema\" />";
                case "searchConfigurations": return "<Search />";
                case "ui": return "<Menus />";
                default: return "<RallaVik />";
            }
        }

        [Fact]
        public void CreateSite_MakesTheSubSiteFromThePackageAndTheCallersDetails()
        {
            string folder = ProgramRunner.NewFolder() + Path.DirectorySeparatorChar;
            try
            {
                var constructor = typeof(FilePathData).GetConstructors().Single();
                var builtIn = (FilePathData)constructor.Invoke(constructor.GetParameters().Select(p =>
                {
                    string file = folder + p.Name + ".xml";
                    System.IO.File.WriteAllText(file, ProvisioningTestKey.Sign(MasterFile(p.Name)));
                    return (object)file;
                }).ToArray());
                var custom = (FilePathData)constructor.Invoke(constructor.GetParameters().Select(p => (object)(folder + "custom_" + p.Name + ".xml")).ToArray());

                InMemoryFarm.Clear();
                InMemoryFarm.AddSite("http://sp.test", "Home", "STS#0");
                Site department = InMemoryFarm.AddSite("http://sp.test/sites/dept", "Department", "STS#3");
                var factories = new Factories();
                var processor = new PackageProcessor(false, null, "Tests", "1.0", null, null, null, builtIn, custom, "3.19.2003.0", null,
                    folder + "export", folder + "output", folder + "licence", folder, folder + "payload", folder + "destination", folder + "configuration", factories, factories);
                var spItem = new SpItem(SpScope.Site, department.Url, department.Url, "http://sp.test");
                var parameters = new PackageParameters(new CsomHelper(factories), new HttpClientHelper(factories), new UIMenu { Key = "CREATE_SITE", OptionType = UIOptionType.Create, SpScope = SpScope.Site }, spItem);
                parameters.Add(new GenericSite(null, "Project work", null, "Projects 2024", "projects"));

                IResult result = processor.ExecutePackageOption("TEST", "SITE", spItem, parameters);

                Web created = department.RootWeb.Webs.Single();
                Assert.Equal(("http://sp.test/sites/dept/projects", "Projects 2024", "Project work", "STS#3"), (created.Url, created.Title, created.Description, created.WebTemplate + "#" + created.Configuration));
                Assert.True(result.Successful);
                Assert.Equal((created.Url, created.Id), (result.ResultComponents.Single().Url, result.ResultComponents.Single().ProvisionedComponents.Single().Id));
                Assert.Contains("NONE", Assert.ThrowsAny<Exception>(() => processor.ExecutePackageOption("TEST", "NONE", spItem, parameters)).Message);
            }
            finally
            {
                InMemoryFarm.Clear();
                Directory.Delete(folder, true);
            }
        }
    }
}
