/*
 * Holds two registry subkey path constants: one for user options and one under a Policies branch.
 */
namespace RallaVik.Solutions.Provisioning.Domain
{
    public static class RegistryPaths
    {
        public const string Software_RallaVik_DMF_UserOptions_Root = @"Software\RallaVik\DMF\UserOptions";
        public const string Software_Policies_RallaVik_MIVEREN_Root = @"Software\Policies\RallaVik\MIVEREN";
    }
}
