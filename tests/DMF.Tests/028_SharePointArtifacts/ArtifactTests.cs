using System;
using System.IO;
using System.Runtime.Serialization;
using System.Xml;
using RallaVik.DMF.SharePointArtifacts;
using Xunit;

namespace DMF.Tests.SharePointArtifacts
{
    /// <summary>
    /// The site-tree artifacts: lists read from the service's XML and carried as data contracts.
    /// </summary>
    public class ArtifactTests
    {
        static XmlElement Load(string xml)
        {
            var doc = new XmlDocument();
            doc.LoadXml(xml);
            return doc.DocumentElement;
        }

        static readonly miveRenWeb Web = new miveRenWeb { ID = Guid.NewGuid(), SiteID = Guid.NewGuid(), FullPathString = "http://host/sites/a" };

        [Fact]
        public void ListXml_GivesTemplatePermissionsAndFlags()
        {
            var id = Guid.NewGuid();
            var pictures = new miveRenList(Load($"<List Title='Pictures' Id='{id}' BaseTemplate='PictureLibrary' AbsUrl='http://host/sites/a/Pic%20s/' " +
                                                "EffectivePermissions='4' ChToken='1;3;x' DefaultView='All' MetadataNav='true' />"), Web);
            Assert.Equal(109, pictures.BaseTemplate);
            Assert.True(pictures.IsPictureLibrary);
            Assert.Equal(id, pictures.ID);
            Assert.Equal("http://host/sites/a/Pic s", pictures.FullPathString);
            Assert.Equal(Web.SiteID, pictures.SiteID);
            Assert.Equal("/sites/a", pictures.WebServerRelativeURL);
            Assert.False(pictures.CanAdd);
            Assert.True(pictures.EnableFolderCreation && pictures.HasMetadataNavigation);

            var docs = new miveRenList(Load("<List title='Docs' BASETEMPLATE='101' EffectivePermissions='0' Add='True' EnableFolderCreation='False' />"), Web);
            Assert.Equal("Docs", docs.DisplayText);
            Assert.True(docs.CanAdd);
            Assert.False(docs.EnableFolderCreation);

            Assert.Equal((SPBasePermissions)long.MaxValue, new miveRenList(Load("<List Title='X' />"), Web).EffectiveBasePermissions);
        }

        [Fact]
        public void LiteListXml_IsReadWithItsOwnAttributeNames()
        {
            var web = Guid.NewGuid();
            var list = miveRenLiteList.Create(Load($"<list webid='{web}' siteid='{Guid.NewGuid()}' id='{Guid.NewGuid()}' name='Docs' enablefoldercreation='true' " +
                                                   "enableminorversions='false' enablemoderation='false' enableversioning='true' effectivepermissions='2' />"),
                                              new Uri("http://host/sites/a/Docs/"), "http://host/sites/a", null);
            Assert.Equal(web, list.WebID);
            Assert.Equal("http://host/sites/a/Docs", list.FullPathString);
            Assert.True(list.EnableVersioning && list.EnableFolderCreation);
            Assert.Equal(SPBasePermissions.AddListItems, list.EffectiveBasePermissions);
        }

        [Fact]
        public void DataContract_RoundTripsAndReadsTheOldMemberNames()
        {
            var serializer = new DataContractSerializer(typeof(miveRenList));
            var list = new miveRenList { DisplayText = "Docs", FullPathString = "http://host/Docs/", RequireCheckout = true, EffectiveBasePermissions = SPBasePermissions.AddListItems };
            var stream = new MemoryStream();
            serializer.WriteObject(stream, list);
            stream.Position = 0;
            var copy = (miveRenList)serializer.ReadObject(stream);
            Assert.Equal("http://host/Docs", copy.FullPathString);
            Assert.True(copy.RequireCheckout && copy.CanAdd);

            var ns = "http://schemas.datacontract.org/2004/07/RallaVik.DMF.SharePointArtifacts";
            var old = $"<miveRenList xmlns='{ns}'><DisplayText>Old</DisplayText><PathUriString>http://host/Old/</PathUriString><_CanAdd>true</_CanAdd></miveRenList>";
            var oldList = (miveRenList)serializer.ReadObject(XmlReader.Create(new StringReader(old)));
            Assert.Equal("http://host/Old", oldList.FullPathString);
            Assert.True(oldList.CanAdd);
        }
    }
}
