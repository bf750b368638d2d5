/*
 * Filter kinds; MenuOption is the only member and has the value 0.
 */
namespace RallaVik.DMF.PnpCore.Domain.Rule
{
    public enum FilterType
    {
        MenuOption,
    }
}
