/*
 * Holds the product's display name as a single compile-time constant.
 */
namespace RallaVik.Solutions.Provisioning.Shared
{
    public static class Product
    {
        public const string Name = "RallaVik Provisioner";
    }
}
