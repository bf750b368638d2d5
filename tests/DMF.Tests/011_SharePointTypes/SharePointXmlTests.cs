using System;
using System.Linq;
using System.Xml;
using RallaVik.SharePoint.Types;
using Xunit;

namespace DMF.Tests.SharePointTypes
{
    /// <summary>
    /// Lists.asmx answers (GetList, GetListItems, GetListContentTypes, GetListContentType) read into the model.
    /// </summary>
    public class SharePointXmlTests
    {
        internal const string Soap = "http://schemas.microsoft.com/sharepoint/soap/";
        const string ListId = "{6f4d0b6a-1c2b-4a43-9e3c-1d2e3f405162}";
        const string WebId = "{0a1b2c3d-0000-4000-8000-000000000001}";

        internal static readonly string ListXml =
            $"<List xmlns='{Soap}' ID='{ListId}' Title='Documents' Name='{ListId}' ServerTemplate='101' WebFullUrl='/sites/a/' WebId='{WebId}'" +
            " EnableFolderCreation='True' EnableMinorVersion='False' EnableVersioning='True' EnableModeration='False' RequireCheckout='True'>" +
            "<Fields><Field ID='{fa564e0f-0c70-4ab9-b863-0177e6ddd247}' Type='Text' Name='Title' DisplayName='Title' />" +
            "<Field ID='{11111111-2222-3333-4444-555555555555}' Type='Number' Name='Amount' DisplayName='Amount' LCID='1033' />" +
            "<Field ID='{22222222-2222-3333-4444-555555555555}' Type='Calculated' Name='Total' DisplayName='Total'><Formula>=[Amount]*2</Formula></Field></Fields>" +
            "<RegionalSettings><Language>1033</Language><Locale>1031</Locale></RegionalSettings></List>";

        static XmlElement Load(string xml)
        {
            var doc = new XmlDocument();
            doc.LoadXml(xml);
            return doc.DocumentElement;
        }

        [Fact]
        public void GetList_ReadsListFieldsAndWebLocale()
        {
            var list = new miveRenList(ListXml, "http://host/sites/a/Shared Documents", 0);

            Assert.Equal("Documents", list.Title);
            Assert.Equal(new Guid(WebId), list.webID);
            Assert.Equal("http://host/sites/a", list.ParentWebURL);
            Assert.Equal("/sites/a", list.WebServerRelativeURL);
            Assert.True(list.EnableVersioning);
            Assert.True(list.RequireCheckout);
            Assert.False(list.IsPictureLibrary);

            var fields = list.Fields.ToList();
            Assert.Equal(new[] { "Title", "Amount", "Total" }, fields.Select(f => f.InternalName));
            Assert.Equal(1031, fields[0].LCID);      // from the web's RegionalSettings
            Assert.Equal(1033, fields[1].LCID);      // the field's own LCID wins
            Assert.Equal("=[Amount]*2", Assert.IsType<miveRenFieldCalculated>(fields[2]).Formula);
            Assert.Contains("Name='Amount'".Replace('\'', '"'), list.GetFieldSchemaXml("AMOUNT"));
            Assert.Equal(string.Empty, list.GetFieldSchemaXml("Missing"));

            var clone = list.Clone();
            Assert.Equal(3, clone.Fields.Count);
            Assert.Equal(list.ListUrl, clone.ListUrl);
        }

        [Fact]
        public void GetList_FieldIsFoundByItsDisplayName()
        {
            Assert.Equal("ows_Amount", new miveRenList(ListXml, "http://host/sites/a/Shared Documents", 0).GetInternalFieldName("Amount"));
        }

        [Fact]
        public void Folder_IsAListWithItsFolderAndSiteRelativeUrl()
        {
            var folder = new miveRenFolder(Load(ListXml), "http://host/sites/a/Shared Documents/Sub", "http://host/sites/a/");

            Assert.Equal(ListId.Trim('{', '}'), folder.parentListId);
            Assert.Equal("Shared Documents/Sub", folder.siteRelFolderURL);
            Assert.Equal("http://host/sites/a", folder.ParentWebURL);
            Assert.Equal("Shared Documents/Sub", folder.Clone().siteRelFolderURL);
        }

        [Fact]
        public void GetListItems_ReadsRowsAndStripsLookupPrefixes()
        {
            var xml = $"<listitems xmlns:rs='urn:schemas-microsoft-com:rowset' xmlns:z='#RowsetSchema' xmlns='{Soap}'><rs:data ItemCount='2'>" +
                      "<z:row ows_ID='7' ows_Title='Zeta' ows_FileLeafRef='7;#b.docx' ows_UniqueId='7;#{ABC}' ows_Amount='float;#12.500000' ows_CheckoutUser='3;#Ann' />" +
                      "<z:row ows_ID='8' ows_Title='Alpha' ows_FileLeafRef='8;#a.docx' ows_UniqueId='8;#{DEF}' ows_Amount='float;#10' />" +
                      "</rs:data></listitems>";
            var items = new miveRenListItems(Load(xml));

            var first = items.Items[0];
            Assert.Equal("b.docx", first.FileLeafRef);
            Assert.Equal("ABC", first.UniqueID);
            Assert.Equal("12.5", first.GetFieldValue("OWS_AMOUNT"));
            Assert.Equal("10", items.Items[1].GetFieldValue("ows_Amount"));
            Assert.True(first.IsCheckedOut());
            Assert.False(items.Items[1].IsCheckedOut());

            items.SortItemsByField("Title");
            Assert.Equal(new[] { "Alpha", "Zeta" }, items.Items.Select(i => i.Title));
        }

        [Fact]
        public void CreateFromXml_ReadsServiceFileItemsAndRejectsErrors()
        {
            var item = miveRenListItem.CreateFromXML(Load("<SPFileItem><ID>4</ID><FileLeafRef>c.docx</FileLeafRef><CheckedOutUser>Ann</CheckedOutUser></SPFileItem>"));
            Assert.Equal("4", item.Id);
            Assert.Equal("c.docx", item.FileName);
            Assert.True(item.IsCheckedOut());

            Assert.Null(miveRenListItem.CreateFromXML(Load("<error>List not found</error>")));
        }

        [Fact]
        public void CreateFromXml_ReadsASerializedListItem()
        {
            var item = new miveRenListItem(Load("<row ows_ID='7' ows_Title='Zeta' ows_FileLeafRef='7;#b.docx' ows_UniqueId='7;#{ABC}' ows_EncodedAbsUrl='http://host/b.docx'" +
                                                " ows_GUID='{DEF}' ows_Modified='2024-01-02' RootServerURL='http://host' />"));
            var xml = new System.IO.StringWriter();
            using (var writer = XmlWriter.Create(xml))
                new System.Runtime.Serialization.DataContractSerializer(typeof(miveRenListItem)).WriteObject(writer, item);

            var copy = miveRenListItem.CreateFromXML(Load(xml.ToString()));

            Assert.Equal(("7", "Zeta", "b.docx"), (copy.Id, copy.Title, copy.FileLeafRef));
        }

        [Fact]
        public void CreateFromXml_KeepsARowWhoseValuesSayNotFound()
        {
            var item = miveRenListItem.CreateFromXML(Load("<row ows_ID='9' ows_Title='Page not found report' ows_FileLeafRef='9;#r.docx' />"));

            Assert.Equal("Page not found report", item.Title);
            Assert.Null(miveRenListItem.CreateFromXML(Load("<notfound>File not found</notfound>")));
        }

        [Fact]
        public void CreateFromXml_ReadsEachServiceFileItemFromItsOwnNode()
        {
            var items = Load("<items><SPFileItem><ID>4</ID><FileLeafRef>c.docx</FileLeafRef></SPFileItem>" +
                             "<SPFileItem><fields ows_ID='5' ows_FileLeafRef='d.docx' /></SPFileItem></items>");

            Assert.Equal(new[] { "c.docx", "d.docx" }, items.ChildNodes.Cast<XmlNode>().Select(n => miveRenListItem.CreateFromXML(n).FileName));
        }

        [Fact]
        public void GetListContentTypes_ReadsEachContentTypeInfo()
        {
            var xml = $"<ContentTypes xmlns='{Soap}'><ContentType Name='Document' ID='0x0101' Description='A document' Scope='http://host/sites/a' />" +
                      "<ContentType Name='Folder' ID='0x0120' Description='' Scope='http://host/sites/a' /></ContentTypes>";
            var infos = new miveRenContentTypeInfoCollection(Load(xml));

            Assert.Equal(new[] { "Document", "Folder" }, infos.Items.Select(i => i.Name));
            Assert.Equal("0x0120", infos.Items[1].Id);
            Assert.Same(infos, infos.Items[0].Collection);
        }

        internal const string ContentTypeXml =
            "<ContentType ID='0x0120D520' Name='Matter' Version='3' Description='A matter' xmlns=\"" + Soap + "\"><Fields>" +
            "<Field ID='{aaaaaaaa-0000-4000-8000-000000000001}' Type='Choice' Name='Colour' DisplayName='Colour' Required='TRUE' FillInChoice='FALSE'>" +
            "<Default>Blue</Default><CHOICES><CHOICE>Red</CHOICE><CHOICE>Blue</CHOICE></CHOICES></Field>" +
            "<Field ID='{aaaaaaaa-0000-4000-8000-000000000002}' Type='TaxonomyFieldType' Name='Topic' DisplayName='Topic'><Customization><ArrayOfProperty>" +
            "<Property><Name>TextField</Name><Value>{aaaaaaaa-0000-4000-8000-000000000003}</Value></Property>" +
            "<Property><Name>IsKeyword</Name><Value>false</Value></Property></ArrayOfProperty></Customization></Field>" +
            "<Field ID='{aaaaaaaa-0000-4000-8000-000000000003}' Type='Note' Name='Topic_0' DisplayName='Topic_0' Hidden='TRUE' ShowInEditForm='FALSE' />" +
            "</Fields><XmlDocuments><XmlDocument NamespaceURI='http://schemas.microsoft.com/office/documentsets/sharedfields'>" +
            "<sf:SharedFields xmlns:sf='http://schemas.microsoft.com/office/documentsets/sharedfields'><SharedField id='aaaaaaaa-0000-4000-8000-000000000001' /></sf:SharedFields>" +
            "</XmlDocument></XmlDocuments></ContentType>";

        [Fact]
        public void GetListContentType_ReadsFieldsInOrderWithChoicesDefaultsAndSharing()
        {
            var list = new miveRenList(ListXml, "http://host/sites/a/Shared Documents", 0);
            var ct = new miveRenContentType(Load(ContentTypeXml), list, new miveRenSite(new Uri("http://host/sites/a")) { LocaleID = 3081 });

            Assert.Equal(new[] { "Matter", "0x0120D520", "3" }, new[] { ct.Name, ct.Id, ct.Version });
            Assert.Same(list, ct.List);
            var colour = ct.Fields[0];
            Assert.Equal(new[] { 0, 1, 2 }, ct.Fields.Select(f => f.Index));
            Assert.Equal(new[] { "Red", "Blue" }, colour.Choices.Select(c => c.DisplayName));
            Assert.Equal("Blue", colour.DefaultValue);
            Assert.True(colour.Required && colour.IsShared && colour.ShowInEditForm);
            Assert.Equal(3081, colour.LCID);                          // no LCID attribute: the site's locale
            Assert.False(ct.Fields[1].IsShared);
            Assert.Equal(ct.Fields[2].Id, ct.Fields[1].taxonomy.TextFieldId);
            Assert.True(ct.Fields[2].IsTaxonomyBackingField());
            Assert.False(ct.Fields[2].ShowInEditForm);

            ct.MergeFolderDefaults(new[] { new System.Collections.Generic.KeyValuePair<string, string>("Colour", "Red") });
            var clone = ct.Clone();
            Assert.Equal("Red", clone.Fields[0].DefaultValue);
            Assert.Same(clone, clone.Fields[0].ContentType);
            Assert.NotSame(colour, clone.Fields[0]);
        }

        [Fact]
        public void ContentTypeListing_GivesChoiceFieldsAnExplicitFillIn()
        {
            // The service's listing carries each schema as text, without the SOAP namespace.
            var schema = System.Security.SecurityElement.Escape(ContentTypeXml.Replace(" FillInChoice='FALSE'", "").Replace(" xmlns=\"" + Soap + "\"", ""));
            var xml = $"<contenttypes><contenttype><id>0x0120D520</id><schema>{schema}</schema></contenttype></contenttypes>";

            var cts = miveRenContentType.CreateDictionaryOfContentTypes(xml, null, new miveRenSite(new Uri("http://host/")));

            var colour = cts["0x0120D520"].Fields[0];
            Assert.Equal("FALSE", colour.Properties["FillInChoice"]);
            Assert.False(colour.ChoiceInfo1.FillInChoice);
        }
    }
}
