/*
 * Keeps a case-insensitive map from extension type names to the product licences that cover them,
 * filled from the licence of each configured server. On construction it snapshots the normalized
 * server URLs and starts a load at once. A throttled subscription to the service's ServersUpdated
 * event reloads licences when the server list really changes. For two minutes after start, an
 * update whose URLs match the snapshot is ignored; a one-shot timer then clears the snapshot, so
 * every later update reloads. Loading runs on a pool thread: servers are queried in parallel, the
 * latest-expiring licence for each extension is kept, and entries that no server reports are
 * dropped.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reactive.Linq;
using System.Reactive.Subjects;
using System.Threading.Tasks;
using System.Timers;
using DMFUtilities;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.LocalService.Licensing;
using RallaVik.DMF.ServiceTypes;
using static RallaVik.DMF.ServiceTypes.RallaVikLicence;
using RallaVik.DMF.WPFExtensions;

namespace RallaVik.DMF.LocalService.Service
{
    /// <summary>
    /// Pairs one extension with the product licence that grants it; the product's expiry decides
    /// whether the extension counts as licensed.
    /// </summary>
    public class ExtensionLicence
    {
        public ProductExtension Extension { get; }

        public Product Product { get; }

        public ExtensionLicence(ProductExtension extension, Product product)
        {
            Extension = extension;
            Product = product;
        }
    }

    public class ExtensionLicensing
    {
        /// <summary>
        /// Keyed by assembly-qualified type name, ignoring case. Refreshes on pool threads write to
        /// it while IsExtensionLicensed reads it.
        /// </summary>
        private ConcurrentDictionary<string, ExtensionLicence> ExtensionLicenses { get; }

        private readonly IList<string> _serversOnInitialize;

        internal ExtensionLicensing()
        {
            ExtensionLicenses = new ConcurrentDictionary<string, ExtensionLicence>(StringComparer.OrdinalIgnoreCase);

            // The subscription is made before the early return below, so updates still reload
            // licences when no servers existed at start. Throttle only passes an event once two
            // seconds go by with no newer one, so a burst of updates yields a single reload.
            Observable.FromEventPattern<EventHandler, EventArgs>(x => LocalDMFService.Current.ServersUpdated += x,
                x => LocalDMFService.Current.ServersUpdated -= x)
                .Throttle(TimeSpan.FromSeconds(2)) // Wait for two seconds for more events to come in.
                .Subscribe(ServersUpdated);

            _serversOnInitialize = GetNormalizedServerUrls(LocalServiceTray.GetServers());

            // With no servers there is nothing to load and no snapshot to clear, so the timer is
            // never created.
            if (!_serversOnInitialize.Any())
            {
                return;
            }

            LoadLicenses();

            // AutoReset false makes the timer fire only once.
            var clearInitialServerUrlsTimer = new Timer(TimeSpan.FromMinutes(2).TotalMilliseconds) { AutoReset = false };

            clearInitialServerUrlsTimer.Elapsed += ClearInitialServerUrlsTimer_OnElapsed;

            clearInitialServerUrlsTimer.Enabled = true;
        }

        private void ClearInitialServerUrlsTimer_OnElapsed(object sender, ElapsedEventArgs e)
        {
            _serversOnInitialize.Clear();

            if (!(sender is Timer timer))
            {
                return;
            }

            timer.Elapsed -= ClearInitialServerUrlsTimer_OnElapsed;
            timer.Dispose();
        }
        
        private void ServersUpdated(System.Reactive.EventPattern<EventArgs> args)
        {
            // Order is ignored: with a snapshot of [a, b], a current list of [b, a] skips the
            // reload, while [a] differs in count and reloads.
            var serverUrlsNow = GetNormalizedServerUrls(LocalServiceTray.GetServers());

            // If there were servers on initialization, and they are all still there then exit here, rather than make calls to extension apis.
            if (_serversOnInitialize.Any() && serverUrlsNow.All(_serversOnInitialize.Contains) && _serversOnInitialize.Count == serverUrlsNow.Count)
            {
                return;
            }

            LoadLicenses();
        }

        /// <summary>
        /// Returns false when no licence is stored for the type name or when the stored product has
        /// expired, so extensions whose licences are still loading count as unlicensed.
        /// </summary>
        public bool IsExtensionLicensed(string assemblyQualifiedExtensionTypeName)
        {
            if (!ExtensionLicenses.TryGetValue(assemblyQualifiedExtensionTypeName, out var extensionLicence))
            {
                return false;
            }

            return !extensionLicence.Product.IsExpired;
        }

        private void LoadLicenses()
        {
            // The task is not awaited, so this returns at once and the map fills in later.
            RefreshAsync(false);
        }

        /// <summary>
        /// fetchFromServer reaches LicenceManager as forceRefresh; the startup and server-update
        /// paths pass false.
        /// </summary>
        internal async Task RefreshAsync(bool fetchFromServer)
        {
            await Task.Run(() => Refresh(fetchFromServer));
        }

        private void Refresh(bool fetchFromServer)
        {
            var servers = LocalServiceTray.GetServers();

            var newLicenses = new ConcurrentBag<ExtensionLicence>();

            // Each server lookup catches its own errors and yields an empty list, so one failing
            // server does not stop the others. The bag accepts concurrent adds.
            System.Threading.Tasks.Parallel.ForEach(servers, server =>
            {
                AddExtensionLicensesToBag(GetExtensionLicenses(server, fetchFromServer), newLicenses);
            });

            UpdateSavedLicenses(newLicenses);
        }

        private static void AddExtensionLicensesToBag(IList<ExtensionLicence> licenses, ConcurrentBag<ExtensionLicence> bag)
        {
            if (!licenses.Any())
            {
                return;
            }

            foreach (var license in licenses)
            {
                bag.Add(license);
            }
        }

        private static IList<ExtensionLicence> GetExtensionLicenses(Server server, bool forceRefresh)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(server?.path?.ToString()))
                {
                    return new List<ExtensionLicence>();
                }

                var validStaticLicenceCodes = DMFApplication.GetValidLicenceCodes();

                // A null licence leaves products null, which yields an empty list below.
                var rallaVikLicence = LicenceManager.GetLicence(server, validStaticLicenceCodes, forceRefresh);

                var products = rallaVikLicence?.Products;

                return GetExtensionLicensesFromProducts(products);
            }
            catch (Exception ex)
            {
                Trace.WriteWarning(ex.ToString());

                return new List<ExtensionLicence>();
            }
        }

        private static IList<ExtensionLicence> GetExtensionLicensesFromProducts(IList<Product> products)
        {
            var extensionLicences = new List<ExtensionLicence>();

            if (products == null)
            {
                return extensionLicences;
            }

            foreach (var product in products)
            {
                if (!GetExtensionLicensesFromProduct(product, out var licensesFromProduct))
                {
                    continue;
                }

                extensionLicences.AddRange(licensesFromProduct);
            }

            return extensionLicences;
        }

        /// <summary>
        /// Returns false for a null product, a product without extensions, or an error. Otherwise
        /// it makes one licence per extension, each sharing the same product.
        /// </summary>
        private static bool GetExtensionLicensesFromProduct(Product product, out IList<ExtensionLicence> licenses)
        {
            licenses = new List<ExtensionLicence>();

            try
            {
                if (product == null)
                {
                    return false;
                }

                if (!product.HasExtensions())
                {
                    return false;
                }

                foreach (var extension in product.Extensions)
                {
                    licenses.Add(new ExtensionLicence(extension, product));
                }

                return licenses.Any();
            }
            catch (Exception ex)
            {
                Trace.WriteError(ex);
                return false;
            }
        }

        private void UpdateSavedLicenses(ConcurrentBag<ExtensionLicence> newLicenses)
        {
            // Every stored key starts as a candidate for removal. Each key seen in this refresh is
            // struck off, so whatever remains was reported by no server.
            var licensesToRemove = new Dictionary<string, ExtensionLicence>(ExtensionLicenses, StringComparer.OrdinalIgnoreCase);

            foreach (var licenseGroup in newLicenses.GroupBy(x => x.Extension.AssemblyQualifiedTypeName))
            {
                try
                {
                    // When several servers report the same extension, the licence with the latest
                    // expiry wins.
                    var freshestLicense = licenseGroup.OrderByDescending(x => x.Product.ExpiryDate).First();

                    // A stored licence that expires later than the fresh one is kept.
                    ExtensionLicenses.AddOrUpdate(licenseGroup.Key, freshestLicense,
                        (_, existingValue) => freshestLicense.Product.ExpiryDate > existingValue.Product.ExpiryDate ? freshestLicense : existingValue);

                    licensesToRemove.Remove(licenseGroup.Key);
                }
                catch (Exception ex)
                {
                    Trace.WriteError(ex);
                }
            }

            // If every lookup came back empty, this removes every stored licence.
            CleanOrphanedLicense(licensesToRemove);
        }
        
        private void CleanOrphanedLicense(Dictionary<string, ExtensionLicence> licensesToRemove)
        {
            if (!licensesToRemove.Any())
            {
                return;
            }

            foreach (var licenseToRemove in licensesToRemove)
            {
                try
                {
                    ExtensionLicenses.TryRemove(licenseToRemove.Key, out _);
                }
                catch (Exception ex)
                {
                    Trace.WriteError(ex);
                }
            }

            licensesToRemove.Clear();
        }

        private static IList<string> GetNormalizedServerUrls(IEnumerable<IServer> servers)
        {
            // Blank paths are skipped, and the rest are lowercased with slashes trimmed at both
            // ends, so Host/Site/ becomes host/site. Null input gives an empty list.
            return servers?
                .Where(s => !string.IsNullOrWhiteSpace(s?.Path?.ToString()))
                .Select(s => s.Path.ToString().ToLowerInvariant().Trim('/'))
                .ToList()
                ?? new List<string>();
        }
    }
}
