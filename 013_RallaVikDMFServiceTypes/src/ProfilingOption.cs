/*
 * Four profiling choices numbered 1 to 4; zero, the enum default, matches none.
 */
namespace RallaVik.DMF.ServiceTypes
{
    public enum ProfilingOption
    {
        AllRequiredAndOptionalProperties = 1,
        OnlyRequiredProperties = 2,
        OnlyRequiredPropertiesWithNoDefaultValue = 3,
        OnlyRequiredAndOptionalPropertiesWithNoDefaultValue = 4,
    }
}
