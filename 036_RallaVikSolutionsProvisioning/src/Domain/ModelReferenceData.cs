/*
 * Turns the shared reference data (languages, locales, time zones, site templates) into observable
 * collections that view models can bind to, and turns a UI menu into a collection of feature view
 * models. Each call builds a new collection, so changes made to one result are not seen by another
 * caller.
 */
using System.Collections.ObjectModel;
using System.Linq;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.Solutions.Provisioning.ViewModel;
using RallaVik.Solutions.Provisioning.Shared.Domain.Data;
using RallaVik.Solutions.Provisioning.Shared.Helpers;

namespace RallaVik.Solutions.Provisioning.Domain
{
    internal static class ModelReferenceData
    {
        internal static ObservableCollection<Language> GetLanguages()
        {
            return new ObservableCollection<Language>(ReferenceDataHelper.GetLanguages());
        }

        internal static ObservableCollection<Locale> GetLocales()
        {
            return new ObservableCollection<Locale>(ReferenceDataHelper.GetLocales());
        }

        internal static ObservableCollection<Timezone> GetTimezones()
        {
            return new ObservableCollection<Timezone>(ReferenceDataHelper.GetTimezones());
        }
        
        internal static ObservableCollection<SiteTemplate> GetSiteTemplates()
        {
            // Only enabled templates are kept, sorted by ascending SortOrder; OrderBy is stable,
            // so templates with equal SortOrder keep the helper's order.
            return new ObservableCollection<SiteTemplate>(ReferenceDataHelper.GetSiteTemplates()
                .Where(template => template.Enabled)
                .OrderBy(template => template.SortOrder)
                .ToList());
        }

        internal static ObservableCollection<FeatureViewModel> ToObservableCollection(UIMenu menu)
        {
            var features = new ObservableCollection<FeatureViewModel>();
            foreach (var o in menu.Options)
            {
                // One view model per menu option, in menu order, always created with the third
                // argument set to false.
                features.Add(new FeatureViewModel(o.PackageKey, o.Key, false, o.Description, o.Title, o.IncludeList,
                    o.IncludeRepair, o.IncludeConfigurationZipFiles));
            }

            return features;
        }
    }
}
