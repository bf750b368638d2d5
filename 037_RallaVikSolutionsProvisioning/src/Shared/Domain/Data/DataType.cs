/*
 * Data kinds that start at 1. Custom to Support are fixed at 1 to 5, and the members after them
 * continue the count, so Package is 6 and Invitation is 19; no member has the value 0.
 */
namespace RallaVik.Solutions.Provisioning.Shared.Domain.Data
{
    public enum DataType
    {
        Custom = 0x1,
        BuiltIn = 0x2,
        Updated = 0x3,
        Replaced = 0x4,
        Support = 0x5,
        Package,
        Config,
        Configuration,
        Default,
        New,
        New_IsCustom,
        Override,
        Mixture,
        BuiltInToModifyRuntime,
        Builtin_And_Custom,
        Builtin_And_Custom_And_Solution,
        Command,
        Template,
        Invitation
    }
}
