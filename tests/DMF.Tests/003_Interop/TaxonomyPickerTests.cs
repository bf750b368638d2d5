using System;
using System.Linq;
using System.Threading.Tasks;
using RallaVik.DMF.WPFExtensions.Controls.LookAhead.Taxonomy;
using RallaVik.SharePoint.Types;
using Xunit;

namespace DMF.Tests.Interop
{
    /// <summary>The view model TaxonomyPicker.Create gives its picker (WPF itself is not touched).</summary>
    public class TaxonomyPickerTests : IClassFixture<RemoteCommandServiceStandIn>
    {
        private readonly RemoteCommandServiceStandIn _service;

        public TaxonomyPickerTests(RemoteCommandServiceStandIn service) => _service = service;

        [Fact]
        public async Task SearchingOffersTheMatchingTermsOfTheTermSet_AndThePickedTermIsTheSelectedValue()
        {
            var viewModel = new WebViewModel("https://sp.example/sites/hr", Guid.Empty, Guid.NewGuid(), _service.TermSetId, false) { SearchText = "fi" };

            await viewModel.SearchAsync();

            var offered = viewModel.SearchItems.Cast<FieldTaxonomyValue>().ToList();
            Assert.Equal(new[] { "Finance", "Fire Safety" }, offered.Select(t => t.DisplayName));
            viewModel.AddToSelectedItems(offered[0]);
            Assert.Equal("Finance|" + _service.Terms["Finance"], FieldTaxonomyValue.ToFormattedStringValue(viewModel.SelectedTerms));
        }
    }
}
