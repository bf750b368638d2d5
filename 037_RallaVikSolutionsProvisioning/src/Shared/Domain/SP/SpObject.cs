/*
 * Abstract base for the SP and TM operation types. Each subclass constructor passes its fixed
 * OperationType, followed by the request's package key, option key and URL, in that positional
 * order. All of these stay settable afterwards.
 */
using RallaVik.Solutions.Provisioning.Shared.Domain.Catalogue;

namespace RallaVik.Solutions.Provisioning.Shared.Domain.SP {
    public abstract class SpObject {
        public OperationType OperationType { get; set; }
        public string PackageKey { get; set; }
        public string OptionKey { get; set; }
        public string Url { get; set; }
        protected SpObject(OperationType operationType, string packageKey, string optionKey, string url) {
            OperationType = operationType;
            PackageKey = packageKey;
            OptionKey = optionKey;
            Url = url;
        }
    }
}
