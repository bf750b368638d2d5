using System;
using RallaVik.SharePoint.Types;
using Xunit;

namespace DMF.Tests.SharePointTypes
{
    /// <summary>
    /// Lookup fields: their source, the custom field pack's lookups and the columns DMF fills itself.
    /// </summary>
    public class FieldLookupTests
    {
        static Field NewField(string type, string name = "F", string attributes = "", string inner = "")
        {
            return new Field($"<Field ID='{Guid.NewGuid():B}' Type='{type}' Name='{name}' DisplayName='F' {attributes}>{inner}</Field>");
        }

        static string Customization(string name, string value) =>
            $"<Customization><ArrayOfProperty><Property><Name>{name}</Name><Value>{value}</Value></Property></ArrayOfProperty></Customization>";

        [Fact]
        public void Lookup_ReadsTheSourceAndTheCustomFieldPackSettings()
        {
            var plain = NewField("Lookup", attributes: "List='{5E2B6A2C-1F7E-4E0B-9C8A-0D2E4B1A7C33}' ShowField='Title'");
            Assert.Equal("Title", plain.Lookup.ShowField);
            Assert.Equal("{5E2B6A2C-1F7E-4E0B-9C8A-0D2E4B1A7C33}", plain.Lookup.List);
            Assert.False(plain.Lookup.IsCustomFieldPackLookup);
            Assert.Same(plain.Choices, plain.Lookup.Choices);

            var active = NewField("ActiveLookup", inner: Customization("LookupListHasActiveField", "TRUE"));
            Assert.True(active.IsLookupBaseType);
            Assert.True(active.Lookup.IsCustomFieldPackLookup);
            Assert.True(active.Lookup.CustomFieldPack.IsActiveLookup);
            Assert.True(active.Lookup.CustomFieldPack.LookupListHasActiveField);

            var cascading = NewField("CascadingLookupMulti", inner: Customization("CascadeParentField", "Region") + Customization("CascadeFilterField", "RegionRef"));
            Assert.True(cascading.IsLookupMultiBaseType);
            Assert.True(cascading.Lookup.CustomFieldPack.IsCascadingLookup);
            Assert.False(cascading.Lookup.CustomFieldPack.LookupListHasActiveField);
            Assert.Equal("Region", cascading.Lookup.CustomFieldPack.CascadeParentField);
            Assert.Equal("RegionRef", cascading.Lookup.CustomFieldPack.CascadeFilterField);

            Assert.True(NewField("Text", "mvAuthor").IsDmfReservedProperty);
            Assert.True(NewField("Text", "SentOn").IsDmfReservedProperty);
            Assert.False(NewField("Text", "Title").IsDmfReservedProperty);

            var choice = new Field.Choice("3", "North");
            choice.Values["Active"] = "1";
            Assert.Equal("1", choice.Clone().Values["Active"]);
        }
    }
}
