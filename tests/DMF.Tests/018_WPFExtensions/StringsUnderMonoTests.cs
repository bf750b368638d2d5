using System.Linq;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Models;
using Xunit;

namespace DMF.Tests.WPFExtensions
{
    /// <summary>
    /// The _DMF_* strings (Resources/DMFStrings.xaml) in a process without WPF windows, set up the way the local service
    /// does (DMFApplication.InitialiseStrings); under Mono the tree view-models load through the PresentationFramework stand-in.
    /// </summary>
    public class StringsUnderMonoTests
    {
        [Fact]
        public void RootViewModelsTakeTheirNamesFromTheStrings()
        {
            DMFApplication.InitialiseStrings();

            var recents = RecentRootVM.CreateNew();

            Assert.Equal("SharePoint", recents.Name);
            Assert.Equal(new[] { "Recent searches", "Recent locations" },
                recents.Recents.Where(r => r is RecentSearchesVM || r is RecentLocationsVM).Select(r => r.Name));
            Assert.Equal("My favorites", new FavouriteRootVM().Name);
            Assert.Equal("Recycle bin", DMFUtilities.DMFLanguageCentre._RecycleBin());
        }
    }
}
