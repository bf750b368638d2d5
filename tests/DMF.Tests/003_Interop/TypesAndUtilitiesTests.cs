using System;
using RallaVik.DMF.Interop.Types;
using RallaVik.DMF.Interop.Utilities;
using ServerType = RallaVik.DMF.ServiceTypes.ServerType;
using Xunit;

namespace DMF.Tests.Interop
{
    public class TypesAndUtilitiesTests
    {
        [Fact]
        public void Server_ShowsTheWrappedServersValues_ItsTypeIncluded()
        {
            var server = new RallaVik.DMF.ServiceTypes.Server
            {
                Title = "Contoso", path = new Uri("https://contoso.sharepoint.com"), timeout = 90, authenticationMethod = "Claims",
                IsLite = true, search = true, ServerType = ServerType.GetServerType(5),
            };

            var wrapper = Wrapper.Wrap<RallaVik.DMF.Interop.Types.Server>(server);

            Assert.Equal("Contoso", wrapper.Title);
            Assert.Equal(new Uri("https://contoso.sharepoint.com"), wrapper.Path);
            Assert.Equal(90, wrapper.Timeout);
            Assert.Equal("Claims", wrapper.AuthenticationMethod);
            Assert.True(wrapper.IsLite);
            Assert.True(wrapper.Search);
            IServerType type = wrapper.ServerType;
            Assert.Equal(5, type.Id);
            Assert.Equal("SharePoint Online", type.Title);
            Assert.True(type.IsLite);
            Assert.True(type.canSearch);
            Assert.False(type.IsMoss);

            server.timeout = 120;
            Assert.Equal(120, wrapper.Timeout);
        }

        [Fact]
        public void DMFUrlUtility_SplitsEscapesAndRecognisesSharePointOnline()
        {
            Assert.Equal("/sites/a/Shared Documents/b.docx", DMFUrlUtility.GetServerRelativeUrl("https://sp.example/sites/a/Shared Documents/b.docx"));
            Assert.Equal("/sites/a", DMFUrlUtility.GetServerRelativeUrl("https://sp.example/sites/a/"));
            Assert.Equal("/", DMFUrlUtility.GetServerRelativeUrl("https://sp.example"));

            Assert.Equal("O%27%27Neil%20%26%20Co%2F1", DMFUrlUtility.EscapeAndEncodeUrlComponent("O'Neil & Co/1"));

            Assert.True(DMFUrlUtility.Is365("https://contoso.sharepoint.com/sites/a/Shared Documents"));
            Assert.False(DMFUrlUtility.Is365("https://sp.example/sites/a"));
            Assert.False(DMFUrlUtility.Is365(""));
        }
    }
}
