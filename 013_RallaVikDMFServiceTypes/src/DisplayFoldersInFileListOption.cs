/*
 * Three options numbered from 1, so the default value 0 names none.
 */
namespace RallaVik.DMF.ServiceTypes
{
    public enum DisplayFoldersInFileListOption
    {
        Always = 1,
        Never,
        DeterminedByView,
    }
}
