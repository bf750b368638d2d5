/*
 * Gathers MEF-imported extensions of four kinds: first-run experiences, recurring jobs, favorites
 * providers and refreshable favorites providers. A composition container fills the private lazy
 * imports along with their metadata dictionaries. Each public property passes its imports through
 * GetSupportedImports on every read and returns only the supported instances.
 */
using RallaVik.DMF.Extensibility.FirstRun;
using RallaVik.DMF.Extensibility.Jobs;
using RallaVik.DMF.Extensibility.PushFavorites;
using RallaVik.DMF.WPFExtensions.Utilities;
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;

namespace RallaVik.DMF.LocalService
{
	public sealed class LocalServiceHostedExtensions
	{
		/// <summary>
		/// A required Shared policy limits matches to exports that allow a single shared instance,
		/// so every importer receives the same object.
		/// </summary>
		[ImportMany(RequiredCreationPolicy = CreationPolicy.Shared)]
		private IEnumerable<Lazy<IFirstRunExperience, IDictionary<string, object>>> LazyFirstRunExperiences { get; set; }

		[ImportMany(RequiredCreationPolicy = CreationPolicy.Shared)]
		private IEnumerable<Lazy<IRecurringJob, IDictionary<string, object>>> LazyRecurringJobs { get; set; }

		[ImportMany(RequiredCreationPolicy = CreationPolicy.Shared)]
		private IEnumerable<Lazy<IFavoritesProvider, IDictionary<string, object>>> LazyFavoritesProviders { get; set; }

		[ImportMany(RequiredCreationPolicy = CreationPolicy.Shared)]
		private IEnumerable<Lazy<IRefreshableFavoritesProvider, IDictionary<string, object>>> LazyRefreshableFavoritesProviders { get; set; }

		public IEnumerable<IFirstRunExperience> FirstRunExperiences => LazyFirstRunExperiences.GetSupportedImports();

		public IEnumerable<IRecurringJob> RecurringJobs => LazyRecurringJobs.GetSupportedImports();

		public IEnumerable<IFavoritesProvider> FavoritesProviders => LazyFavoritesProviders.GetSupportedImports();

		public IEnumerable<IRefreshableFavoritesProvider> RefreshableFavoritesProviders => LazyRefreshableFavoritesProviders.GetSupportedImports();
	}
}
