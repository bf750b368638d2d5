/*
 * Display styles numbered from 0; Both comes at 3, after TitleOnly and UrlOnly.
 */
namespace RallaVik.DMF.ServiceTypes
{
    public enum WebAppDisplayNameStyle
    {
        None,
        TitleOnly,
        UrlOnly,
        Both
    }
}
