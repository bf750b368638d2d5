/*
 * Tracks a provisioning run for reporting. The constructor copies settings from the PackageContext
 * and hashes included and excluded components by Key. It starts a total timer and a per-step timer
 * and sets Step to 1 and Total to 1 plus the included count. Callers set a label with
 * UpdateMessage and then call Increment. Increment records that step's time and processed count in
 * IncrementalMessage, advances Step and restarts the step timer until Finished. GetHeader,
 * GetValidation and GetFooter render divider-separated text blocks from that state.
 */
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Helpers;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using RallaVik.DMF.PnpCore.Domain.SP;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Helpers;

namespace RallaVik.DMF.PnpCore.Domain.Progress {

    public class Progress {
        //#################### Private Fields ####################
        private const string Divider = "------------------";

        // Context Settings
        private readonly string _hostApplicationName;
        private readonly string _hostApplicationVersion;
        private readonly string _pnpVersion;
        private readonly SpVersionType _sharePointVersion;
        public readonly SpItem _spItem;
        private readonly string _packageKey;
        private readonly string _optionKey;
        private readonly bool _isRepair;
        /// <summary>
        /// All three dictionaries are keyed by PackageComponent.Key.
        /// </summary>
        private readonly Dictionary<string, PackageComponent> _componentsIncluded;
        private readonly Dictionary<string, PackageComponent> _componentsExcluded;
        private readonly Dictionary<string, PackageComponent> _componentsSkipped;

        // Timers
        private readonly Stopwatch _total_Stopwatch;

        private Stopwatch _incremental_Stopwatch;

        //#################### Public Proeprties ####################
        public readonly int Total;

        public string Message { get; private set; }

        public string RetryMessage { get; private set; }

        public int Step { get; private set; }

        public string IncrementalMessage { get; private set; }

        public int CountComponentsSkipped { get { return _componentsSkipped.Count; } }

        public bool Finished { get { return Step == Total; } }

        //#################### Constructor ####################
        public Progress(PackageContext context) {
            _hostApplicationName = context.HostApplication_Name;
            _hostApplicationVersion = context.HostApplication_Version;
            _pnpVersion = context.PnP_Version;
            _sharePointVersion = context.SharePointVersion;
            _spItem = context.SpItem;
            _packageKey = context.PackageKey;
            _optionKey = context.OptionKey;
            _isRepair = context.IsRepair;
            try {
                // ToDictionary throws on a duplicate key. The catch then lists the repeated keys
                // so the error says which components clash.
                _componentsIncluded = context.ComponentsIncluded.ToDictionary(component => component.Key, c => c);
            } catch (System.Exception e) {
                IEnumerable<string> duplicates = GetDuplicates(context.ComponentsIncluded);
                throw new ProvisioningException($"Failed to hash the included components in {this.GetType().Namespace}.\n"
                    + (duplicates.Any() ? $"Due to duplicate components: {(string.Join(",", duplicates))}.\n" : string.Empty)
                    + $"Error: {e.Message}");
            }
            try {
                _componentsExcluded = context.ComponentsExcluded.ToDictionary(component => component.Key, c => c);
            } catch (System.Exception e) {
                IEnumerable<string> duplicates = GetDuplicates(context.ComponentsExcluded);
                throw new ProvisioningException($"Failed to hash the excluded components in {this.GetType().Namespace}.\n"
                    + (duplicates.Any() ? $"Due to duplicate components: {(string.Join(",", duplicates))}.\n" : string.Empty)
                    + $"Error: {e.Message}");
            }
            // Starts empty and is filled only by AddSkippedComponent.
            _componentsSkipped = new Dictionary<string, PackageComponent>();

            _total_Stopwatch = new Stopwatch();
            _total_Stopwatch.Start();

            _incremental_Stopwatch = new Stopwatch();
            _incremental_Stopwatch.Start();

            Step = 1;
            // Example: 3 included components give Total 4, so Finished becomes true once Increment
            // calls have processed 3 components in all. Finished uses equality, so a Step pushed
            // past Total never counts as finished.
            Total = Step + _componentsIncluded.Count;
        }

        private IEnumerable<string> GetDuplicates(List<PackageComponent> packageComponents) {
            // Each key that appears more than once is returned once.
            return packageComponents.GroupBy(c => c.Key).Where(key => key.Count() > 1).Select(key => key.Key);
        }

        //#################### Public Methods ####################
        public void AddSkippedComponent(string componentKey) {
            // The key must be among the included components, or a KeyNotFoundException is thrown.
            // Skipping the same key twice throws from Add. Skipping does not change Step.
            PackageComponent component = _componentsIncluded[componentKey];
            _componentsSkipped.Add(component.Key, component);
        }

        public string GetHeader() {
            StringBuilder sb = new StringBuilder();
            sb.AppendLine($"Host Application Name: {_hostApplicationName }");
            sb.AppendLine($"Host Application Version: {_hostApplicationVersion }");
            sb.AppendLine($"PnP Version: {_pnpVersion}");
            sb.AppendLine($"SharePoint Version: {SharePointHelper.SpVersionTypeToString(_sharePointVersion)}");
            // Needs a non-null SpItem from the context.
            sb.AppendLine($"SharePoint Item Url: {_spItem.ItemUrl}");
            sb.AppendLine($"SharePoint Item Scope: {SharePointHelper.SpScopeToString(_spItem.ItemSpScope)}");
            sb.AppendLine($"Package Key: {_packageKey}");
            sb.AppendLine($"Option Key: {_optionKey}");
            sb.AppendLine(Divider);
            sb.AppendLine($"Components Included: {_componentsIncluded.Count}");
            sb.AppendLine(Divider);
            AddComponents(sb, _componentsIncluded.Values.ToList());
            // The excluded section appears only when at least one component was excluded.
            if (_componentsExcluded.Count > 0) {
                sb.AppendLine(Divider);
                sb.AppendLine($"Components Excluded: {_componentsExcluded.Count}");
                sb.AppendLine(Divider);
                AddComponents(sb, _componentsExcluded.Values.ToList());
            }
            sb.Append(Divider);
            return sb.ToString();
        }

        public string GetValidation() {
            StringBuilder sb = new StringBuilder();
            // Before the first Increment, IncrementalMessage is null and this writes an empty
            // line.
            sb.AppendLine(IncrementalMessage);
            if (_isRepair) {
                sb.AppendLine(Divider);
                sb.AppendLine($"Running in Repair Mode");
            }
            if (_componentsSkipped.Count > 0) {
                sb.AppendLine(Divider);
                sb.AppendLine($"Components Skipped: {_componentsSkipped.Count}");
                sb.AppendLine(Divider);
                AddComponents(sb, _componentsSkipped.Values.ToList());
            }
            sb.Append(Divider);

            return sb.ToString();
        }

        private void AddComponents(StringBuilder sb, List<PackageComponent> components) {
            foreach (PackageComponent component in components) {
                sb.AppendLine($"  {component.Key}");
            }
        }

        public void UpdateMessage(string message) {
            Message = message;
        }

        /// <summary>
        /// Example: Message "Fields" with 2 components after 65 seconds gives "Fields: 01 minute 05
        /// seconds (2 components processed)". A count of zero or less leaves Step unchanged and
        /// omits the count.
        /// </summary>
        public void Increment(int componentsProcessed) {
            _incremental_Stopwatch.Stop();
            IncrementalMessage = $"{Message}: {TimeTaken(_incremental_Stopwatch)}";
            if (componentsProcessed > 0) {
                IncrementalMessage = $"{IncrementalMessage} ({componentsProcessed} component{(componentsProcessed == 1 ? string.Empty : "s")} processed)";
                Step += componentsProcessed;
            }
            if (Finished) {
                _total_Stopwatch.Stop();
            } else {
                // A fresh stopwatch each step makes every message time only its own step. Once
                // finished, the step timer stays stopped.
                _incremental_Stopwatch = new Stopwatch();
                _incremental_Stopwatch.Start();
            }
        }

        public string GetFooter(bool includeStartingDivider) {
            StringBuilder sb = new StringBuilder();
            if (includeStartingDivider) {
                sb.AppendLine(Divider);
            }
            // The total stopwatch stops only when Finished. Before that, this shows the live
            // elapsed time so far.
            sb.AppendLine($"Total Time Taken: {TimeTaken(_total_Stopwatch)}");
            sb.Append(Divider);
            return sb.ToString();
        }

        private string TimeTaken(Stopwatch stopwatch) {
            System.TimeSpan ts = stopwatch.Elapsed;
            // Only the Minutes and Seconds parts are used, so whole hours are dropped: 1h 02m 03s
            // prints "02 minutes 03 seconds". A value of exactly 1 uses the singular.
            return $"{ts.Minutes:00} minute{(ts.Minutes == 1 ? string.Empty : "s")} {ts.Seconds:00} second{(ts.Seconds == 1 ? string.Empty : "s")}";
        }
    }
}
