using System;
using System.IO;
using System.Runtime.Serialization;
using System.Text;
using System.Xml;
using RallaVik.DMF.ServiceTypes;
using Xunit;

namespace DMF.Tests.ServiceTypes
{
    public class ServerContractTests
    {
        // A server as the first-run wizard's service reference (005 DMFRegistry) writes it.
        const string ClientXml =
            "<Server xmlns=\"http://schemas.datacontract.org/2004/07/RallaVik.DMF.ServiceTypes\">" +
            "<FarmId>6f1c1d3e-0000-4000-8000-000000000001</FarmId><Is365>true</Is365><IsLite>true</IsLite>" +
            "<ServerType><Id>5</Id><defaultServicePath>LiteServer</defaultServicePath></ServerType>" +
            "<SupportsMetaDataNavigation>true</SupportsMetaDataNavigation><Title>SharePoint Online - T</Title>" +
            "<isMOSS>false</isMOSS><path>https://t.sharepoint.example/</path><timeout>15000</timeout>" +
            "<webServicePath>_vti_bin/LorneLorServiceMOSS.asmx</webServicePath></Server>";

        static Server Read(string xml) =>
            (Server)new DataContractSerializer(typeof(Server)).ReadObject(XmlReader.Create(new StringReader(xml)));

        [Fact]
        public void ServerRoundTripsUnderTheClientsWireNames()
        {
            var server = Read(ClientXml);
            Assert.Equal(new Uri("https://t.sharepoint.example/"), server.path);
            Assert.Equal(15000, server.timeout);
            Assert.True(server.IsLiteServer);
            Assert.True(server.SupportsMetadataNavigation);
            Assert.Equal("LiteServer", server.ServerType.defaultServicePath);
            Assert.Equal(Guid.Parse("6f1c1d3e-0000-4000-8000-000000000001"), server.FarmId);

            var sb = new StringBuilder();
            using (var writer = XmlWriter.Create(sb))
                new DataContractSerializer(typeof(Server)).WriteObject(writer, server);
            Assert.Contains("<SupportsMetaDataNavigation>true</SupportsMetaDataNavigation>", sb.ToString());

            var again = Read(sb.ToString());
            Assert.Equal("SharePoint Online - T", again.Title);
            Assert.True(again.Matches(server));
            Assert.Equal(5, again.ServerType.Id);
        }

        [Fact]
        public void UploadJobStates_UnknownJobEndsPolling_CancelledIsCanceled()
        {
            Assert.False(new UploadJobInfo { State = UploadJobState.Created }.IsCompleted);
            Assert.True(new UploadJobInfo { State = UploadJobState.None }.IsCompleted);
            Assert.True(new UploadJobInfo { State = UploadJobState.Cancelled }.IsCanceled);
        }

        [Fact]
        public void PagedRestCollection_KeepsItsNextPageLink()
        {
            var lists = Newtonsoft.Json.JsonConvert.DeserializeObject<RallaVik.DMF.ServiceTypes.Rest.Lists>("{\"results\":[{\"Title\":\"Documents\"}],\"__next\":\"https://t.example/_api/web/lists?$skiptoken=1\"}");
            Assert.Equal("https://t.example/_api/web/lists?$skiptoken=1", lists.__next);
        }
    }
}
