using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.SharePoint.Types;
using Xunit;

namespace DMF.Tests
{
    /// <summary>
    /// The item model as it travels between the local service and its clients, and the key filters whose field and
    /// values the service turns into the list query. No WPF object is created.
    /// </summary>
    public class ItemModelTests
    {
        [Fact]
        public void ItemsCollectionRoundTripsWithTheContractsKnownTypes()
        {
            // The contract's known types without the tree view-models (they need WPF to load).
            var knownTypes = KnownTypes.GetKnownTypes(null)
                .Where(t => t.Assembly != typeof(FileListItem).Assembly || t.Namespace == typeof(FileListItem).Namespace);
            var file = new SPFileItem { FileName = "Report.docx", FullFilePath = "https://t.example/sites/a/Docs/Report.docx", ID = 7, CheckedOutUser = "Anna" };
            file.Fields["Editor"] = new FileItemField("Editor", "Modified By", "3;#Anna", "User");
            var folder = new SPFolderItem { FileName = "Contracts", FullFilePath = "https://t.example/sites/a/Docs/Contracts" };
            var recent = new RecentFileItem(file, AccessTypes.Opened, new DateTime(2024, 5, 1, 9, 30, 0));
            var sent = new DMFItemsCollection { ViewName = "All Documents", nextPageInfo = "Paged=TRUE&p_ID=7" };
            sent.ItemsCollection.Add(file);
            sent.ItemsCollection.Add(folder);
            sent.ItemsCollection.Add(recent);

            var serializer = new DataContractSerializer(typeof(IDMFItemsCollection), knownTypes);
            var stream = new MemoryStream();
            serializer.WriteObject(stream, sent);
            stream.Position = 0;
            var received = (DMFItemsCollection)serializer.ReadObject(XmlReader.Create(stream));

            // Each row keeps its own type and data, the recent entry the file it stands for.
            Assert.Equal(new[] { typeof(SPFileItem), typeof(SPFolderItem), typeof(RecentFileItem) }, received.ItemsCollection.Select(i => i.GetType()));
            var receivedFile = (SPFileItem)received.ItemsCollection[0];
            Assert.True(receivedFile.IsCheckedOut);
            Assert.Equal("Anna", receivedFile.Fields["Editor"].DisplayValue);
            Assert.Equal("FOLDER", received.ItemsCollection[1].GetBaseIconName());
            var receivedRecent = (RecentFileItem)received.ItemsCollection[2];
            Assert.Equal("Report.docx", receivedRecent.ActualItem.FileName);
            Assert.Equal(AccessTypes.Opened, receivedRecent.AccessType);
            Assert.Equal("Paged=TRUE&p_ID=7", received.nextPageInfo);

            // The received collection still reports changes of its items (the list view listens to it).
            NotifyCollectionChangedEventArgs change = null;
            received.CollectionChanged += (s, e) => change = e;
            received.ItemsCollection.RemoveAt(1);
            Assert.Equal(NotifyCollectionChangedAction.Remove, change?.Action);
        }

        [Fact]
        public void KeyFiltersGiveTheFieldAndValuesOfTheQuery()
        {
            var fields = new List<miveRenField>
            {
                new miveRenField { InternalName = "Status", DisplayName = "State" },
                new miveRenField { InternalName = "State", DisplayName = "Region" },
                new miveRenField { InternalName = "Dept", DisplayName = "Department" },
                new miveRenField { InternalName = "ContentType", DisplayName = "Content Type" },
                new miveRenField { InternalName = "ContentTypeId", DisplayName = "Content Type ID" }
            };

            // Nothing chosen: no field, no values (the query is left alone).
            var (none, noValues) = new ChoiceFilter("1", "Status", "Status", "Status", null, null).GetKeyFilterFieldAndValues(fields);
            Assert.Null(none);
            Assert.Empty(noValues);
            Assert.Null(new ContentTypeKeyFilter().GetKeyFilterFieldAndValues(fields).field);

            // A choice filters its field, found by internal name before display name, else by display name.
            var (status, values) = new ChoiceFilter("1", "Status", "Status", "Status", null, "Open").GetKeyFilterFieldAndValues(fields);
            Assert.Equal("Status", status.InternalName);
            Assert.Equal(new[] { "Open" }, values);
            Assert.Equal("State", new NumberFilter("2", "State", "State", "State", "5").GetKeyFilterFieldAndValues(fields).field.InternalName);
            Assert.Equal("Dept", new DateTimeFilter("3", "department", "Department", "Department", "2024-05-01").GetKeyFilterFieldAndValues(fields).field.InternalName);
            Assert.Null(new NumberFilter("4", "Missing", "Missing", "Missing", "5").GetKeyFilterFieldAndValues(fields).field);

            // A content type filters by id when an id was chosen, else by name.
            Assert.Equal("ContentTypeId", new ContentTypeKeyFilter { SelectedContentType = "0x0101009A" }.GetKeyFilterFieldAndValues(fields).field.InternalName);
            var (byName, names) = new ContentTypeKeyFilter { SelectedContentType = "Contract" }.GetKeyFilterFieldAndValues(fields);
            Assert.Equal("ContentType", byName.InternalName);
            Assert.Equal(new[] { "Contract" }, names);
        }
    }
}
