/*
 * Theme base colours numbered from 1, so the default value 0 names neither of them.
 */
namespace RallaVik.DMF.Interop
{
    public enum ThemeBaseColor
    {
        Light = 1,
        Dark = 2
    };
}
