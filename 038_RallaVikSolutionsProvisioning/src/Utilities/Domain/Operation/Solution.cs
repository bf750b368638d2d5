/*
 * Pairs an option key with a package key. Both are set once by the constructor and are read-only
 * from outside.
 */
namespace RallaVik.Solutions.Provisioning.Utilities.Domain.Operation
{
    public class Solution
    {
        public string OptionKey { get; private set; }
        public string PackageKey { get; private set; }

        public Solution(string optionKey, string packageKey)
        {
            this.OptionKey = optionKey;
            this.PackageKey = packageKey;
        }
    }
}
